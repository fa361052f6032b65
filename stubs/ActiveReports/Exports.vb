' Stand-in exporters for the DataDynamics ActiveReports renderer: each writes the run report's
' headings and rows to a file, as comma separated text, an HTML table or a plain PDF of text lines.
Imports System.IO
Imports System.Net
Imports System.Text
Imports DataDynamics.ActiveReports.Document

Namespace DataDynamics.ActiveReports.Export.Text
    Public Class TextExport
        Public Sub Export(ByVal doc As Document.Document, ByVal filePath As String)
            Dim lines = New List(Of String) From {String.Join(",", doc.Columns.Select(AddressOf Quote))}
            lines.AddRange(doc.Rows.Select(Function(r) String.Join(",", r.Select(AddressOf Quote))))
            File.WriteAllLines(filePath, lines)
        End Sub

        Private Shared Function Quote(ByVal value As String) As String
            If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
            Return """" & value.Replace("""", """""") & """"
        End Function
    End Class
End Namespace

Namespace DataDynamics.ActiveReports.Export.Html
    Public Class HtmlExport
        Public Sub Export(ByVal doc As Document.Document, ByVal filePath As String)
            Dim html As New StringBuilder("<html><body>")
            For Each heading In doc.Headings
                html.Append("<p>").Append(WebUtility.HtmlEncode(heading)).Append("</p>")
            Next
            html.Append("<table><tr>")
            For Each column In doc.Columns
                html.Append("<th>").Append(WebUtility.HtmlEncode(column)).Append("</th>")
            Next
            html.Append("</tr>")
            For Each row In doc.Rows
                html.Append("<tr>")
                For Each value In row
                    html.Append("<td>").Append(WebUtility.HtmlEncode(value)).Append("</td>")
                Next
                html.Append("</tr>")
            Next
            File.WriteAllText(filePath, html.Append("</table></body></html>").ToString())
        End Sub
    End Class
End Namespace

Namespace DataDynamics.ActiveReports.Export.Pdf
    ' Writes one text line per heading and row, 50 lines a page, in the standard Helvetica font.
    Public Class PdfExport
        Private Const LinesPerPage As Integer = 50

        Public Sub Export(ByVal doc As Document.Document, ByVal filePath As String)
            Dim lines = New List(Of String)(doc.Headings)
            lines.Add(String.Join("  ", doc.Columns))
            lines.AddRange(doc.Rows.Select(Function(r) String.Join("  ", r)))
            Dim pageCount = Math.Max(1, CInt(Math.Ceiling(lines.Count / LinesPerPage)))
            ' Objects: 1 catalog, 2 page tree, 3 font, then a page and its content stream per page.
            Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, pageCount).Select(Function(p) (4 + 2 * p) & " 0 R")) & "] /Count " & pageCount & " >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            For page = 0 To pageCount - 1
                Dim text As New StringBuilder("BT /F1 10 Tf 40 800 Td 14 TL")
                For Each line In lines.Skip(page * LinesPerPage).Take(LinesPerPage)
                    text.Append(" (").Append(line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") '")
                Next
                text.Append(" ET")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * page) & " 0 R >>")
                objects.Add("<< /Length " & Encoding.GetEncoding("ISO-8859-1").GetByteCount(text.ToString()) & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream")
            Next
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objects(i)).Append(vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset In offsets
                pdf.Append(offset.ToString("0000000000")).Append(" 00000 n " & vbLf)
            Next
            pdf.Append("trailer << /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            File.WriteAllBytes(filePath, Encoding.GetEncoding("ISO-8859-1").GetBytes(pdf.ToString()))
        End Sub
    End Class
End Namespace

' Stand-in for the DataDynamics ActiveReports renderer, which no package registry serves. It holds only
' the members that aoReport.vb calls: it reads the sections and controls of a layout file, binds a
' DataTable and keeps each row's field values, which the exporters in Exports.vb write out plainly.
' Layout form read here: <Section Name="..."> elements holding <Control Type="Field|Label" Name="..."
' DataField="..." Caption="..."/>. Section scripts are kept as text; no script engine runs them.
Imports System.Collections.ObjectModel
Imports System.Drawing.Printing
Imports System.Xml

Namespace DataDynamics.ActiveReports

    Public Class ActiveReport
        Public ReadOnly Property Sections As New NamedCollection(Of Section)
        Public ReadOnly Property Document As New Document.Document
        Public ReadOnly Property PageSettings As New PageSettings
        Public Property DataSource As Object

        Public Sub LoadLayout(ByVal reader As XmlReader)
            Sections.Clear()
            Dim section As Section = Nothing
            While reader.Read()
                If reader.NodeType <> XmlNodeType.Element Then Continue While
                If reader.Name = "Section" Then
                    section = New Section With {.Name = reader.GetAttribute("Name")}
                    Sections.Add(section)
                ElseIf reader.Name = "Control" AndAlso section IsNot Nothing Then
                    Dim ctl As ARControl = If(reader.GetAttribute("Type") = "Label", New Label, New Field)
                    ctl.Name = reader.GetAttribute("Name")
                    ctl.DataField = If(reader.GetAttribute("DataField"), "")
                    ctl.Caption = If(reader.GetAttribute("Caption"), "")
                    section.Controls.Add(ctl)
                End If
            End While
        End Sub

        ' Labels and texts outside the detail section's fields become the headings; each data row
        ' gives one line of the detail section's field values, in their output format if one is set.
        Public Sub Run(ByVal syncDocument As Boolean)
            Dim data As DataTable = CType(DataSource, DataTable)
            Document.Headings.Clear()
            Document.Columns.Clear()
            Document.Rows.Clear()
            For Each section As Section In Sections
                For Each ctl As ARControl In section.Controls
                    If section.Name = "Detail" AndAlso ctl.DataField <> "" Then
                        Document.Columns.Add(ctl.DataField)
                    ElseIf ctl.Caption & ctl.Text <> "" Then
                        Document.Headings.Add(ctl.Caption & ctl.Text)
                    End If
                Next
            Next
            If data Is Nothing Then Return
            For Each row As DataRow In data.Rows
                Document.Rows.Add(Sections("Detail").Controls.Where(Function(c) c.DataField <> "").Select(Function(c) FormatValue(row(c.DataField), c.OutputFormat)).ToArray())
            Next
        End Sub

        Private Shared Function FormatValue(ByVal value As Object, ByVal format As String) As String
            If format <> "" AndAlso TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(format, Nothing)
            Return Convert.ToString(value)
        End Function
    End Class

    Public Class PageSettings
        Public Property PaperKind As PaperKind
    End Class

    Public Class Section
        Public Property Name As String
        Public Property Script As String = ""
        Public ReadOnly Property Controls As New NamedCollection(Of ARControl)
    End Class

    Public MustInherit Class ARControl
        Public Property Name As String
        Public Property DataField As String = ""
        Public Property Caption As String = ""
        Public Property Text As String = ""
        Public Property Tag As String = ""
        Public Property OutputFormat As String = ""
    End Class

    Public Class Field
        Inherits ARControl
    End Class

    Public Class Label
        Inherits ARControl
    End Class

    ' Sections or controls, also found by name as in rpt.Sections("Detail").Controls("Amount").
    Public Class NamedCollection(Of T)
        Inherits Collection(Of T)
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As T
            Get
                For Each entry As Object In Me
                    If String.Equals(entry.Name, name, StringComparison.OrdinalIgnoreCase) Then Return entry
                Next
                Throw New ArgumentException("Nothing called " & name)
            End Get
        End Property
    End Class

End Namespace

Namespace DataDynamics.ActiveReports.Document

    ' The run report: its headings, the detail columns and one string array per data row.
    Public Class Document
        Public ReadOnly Property Printer As New Printer
        Public ReadOnly Property Headings As New List(Of String)
        Public ReadOnly Property Columns As New List(Of String)
        Public ReadOnly Property Rows As New List(Of String())
    End Class

    Public Class Printer
        Public Property PrinterName As String
        Public Property PaperKind As PaperKind
    End Class

End Namespace

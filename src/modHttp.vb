Imports System.Net
Imports System.Text
Imports System.IO


Module modHttp
    ''<summary>send the information as an xml document to a secure server</summary>
    ''<param name="xml">xml string to send over</param>
    ''<param name="url">location of the server</param>
    ''<param name="appstring">Type of Document (optional)</param>
    ''<param name="soapaction">Must be a valid URI (optional)</param>
    Public Function PostReq(ByRef url As String, ByRef xml As String, Optional ByVal appstring As String = "", Optional ByVal soapaction As String = "") As String

        Try
            Dim encoding As ASCIIEncoding = New ASCIIEncoding() 'Use UTF8Encoding for XML and ASCIIEncoding for text
            ' ASCIIEncoding sends any character outside ASCII as "?".
            Dim postData As Byte() = encoding.GetBytes(xml)

            Dim request As HttpWebRequest = HttpWebRequest.Create(url)
            request.Method = "POST"
            request.Accept = "text/xml"
            ' With a blank appstring, no content type is set and the request keeps its default.
            If Trim(appstring) <> "" Then
                request.ContentType = appstring
            End If
            If Trim(soapaction) <> "" Then
                request.Headers.Add("SOAPAction", soapaction)
            End If


            ' The length must equal the encoded byte count and be set before the request stream is
            ' opened.
            request.ContentLength = postData.Length
            Dim requestStream As Stream = request.GetRequestStream
            requestStream.Write(postData, 0, postData.Length)
            requestStream.Close()

            Dim response As HttpWebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream
            Dim responseReader As New StreamReader(responseStream)
            Dim responsedata As String = responseReader.ReadToEnd
            responseReader.Close()
            responseStream.Close()
            response.Close()

            Return responsedata
        Catch ex As Exception
            ' Any failure returns the exception message in place of the reply, so no exception
            ' leaves this function.
            Return ex.Message
        End Try

    End Function

End Module

' Stand-in for nsoftware.IPWorksSSL.Webuploads (IPWorks SSL): a multipart/form-data file upload over HTTPS.
Imports System.Net
Imports System.Text

Namespace nsoftware.IPWorksSSL
    Public Class Webuploads
        ''' <summary>
        ''' The vendor's licence is not checked.
        ''' </summary>
        Public Property RuntimeLicense As String
        ''' <summary>
        ''' A whole header line, "Authorization: ...".
        ''' </summary>
        Public Property Authorization As String
        Public Property URL As String
        Private ReadOnly formVars As New Specialized.NameValueCollection
        Private ReadOnly fileVars As New Specialized.NameValueCollection

        Public Sub AddFormVar(ByVal name As String, ByVal value As String)
            formVars.Add(name, value)
        End Sub

        Public Sub AddFileVar(ByVal name As String, ByVal fileName As String)
            fileVars.Add(name, fileName)
        End Sub

        ''' <summary>
        ''' Posts the form fields and files as multipart/form-data; a failure throws.
        ''' </summary>
        Public Sub Upload()
            Dim boundary As String = "----" & Guid.NewGuid().ToString("N")
            Dim body As New IO.MemoryStream
            Dim write = Sub(text As String)
                            Dim b As Byte() = Encoding.UTF8.GetBytes(text)
                            body.Write(b, 0, b.Length)
                        End Sub
            For Each name As String In formVars
                write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & name & """" & vbCrLf & vbCrLf & formVars(name) & vbCrLf)
            Next
            For Each name As String In fileVars
                write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & name & """; filename=""" & IO.Path.GetFileName(fileVars(name).Replace("\", "/")) & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
                Dim data As Byte() = IO.File.ReadAllBytes(fileVars(name))
                body.Write(data, 0, data.Length)
                write(vbCrLf)
            Next
            write("--" & boundary & "--" & vbCrLf)
            Dim req As HttpWebRequest = WebRequest.Create(URL)
            req.Method = "POST"
            req.ContentType = "multipart/form-data; boundary=" & boundary
            ' Authorization must be the whole header line, because Headers.Add(String) needs the
            ' name and colon, while IPWorks takes only the header's value and adds the name
            ' itself.
            If Not String.IsNullOrEmpty(Authorization) Then req.Headers.Add(Authorization)
            req.ContentLength = body.Length
            Using s As IO.Stream = req.GetRequestStream()
                body.WriteTo(s)
            End Using
            req.GetResponse().Close()
        End Sub
    End Class
End Namespace

' Stand-in for SprightlySoftAWS.S3.Download (SprightlySoft AWS component): saves an S3 object to a file.
Namespace SprightlySoftAWS.S3
    Public Class Download
        ''' <summary>
        ''' Writes the answer's body to the file; True on a 2xx answer. resumeDownload is not used:
        ''' the file is written whole.
        ''' </summary>
        Public Function DownloadFile(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal localFileName As String, ByVal resumeDownload As Boolean) As Boolean
            Using resp As Net.HttpWebResponse = REST.Send(requestURL, requestMethod, extraRequestHeaders, New Byte() {})
                If resp Is Nothing OrElse CInt(resp.StatusCode) < 200 OrElse CInt(resp.StatusCode) >= 300 Then Return False
                Using f As IO.FileStream = IO.File.Create(localFileName)
                    resp.GetResponseStream().CopyTo(f)
                End Using
            End Using
            Return True
        End Function
    End Class
End Namespace

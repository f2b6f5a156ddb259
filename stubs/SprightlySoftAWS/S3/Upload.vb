' Stand-in for SprightlySoftAWS.S3.Upload (SprightlySoft AWS component): sends a file as an S3 object.
Namespace SprightlySoftAWS.S3
    Public Class Upload
        ''' <summary>
        ''' Sends the file's bytes with the given headers only; True on a 2xx answer.
        ''' </summary>
        Public Function UploadFile(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal localFileName As String) As Boolean
            Using resp As Net.HttpWebResponse = REST.Send(requestURL, requestMethod, extraRequestHeaders, IO.File.ReadAllBytes(localFileName))
                Return resp IsNot Nothing AndAlso CInt(resp.StatusCode) >= 200 AndAlso CInt(resp.StatusCode) < 300
            End Using
        End Function
    End Class
End Namespace

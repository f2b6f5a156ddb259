' Stand-in for SprightlySoftAWS.S3.Download (SprightlySoft AWS component): saves an S3 object to a file.
Namespace SprightlySoftAWS.S3
    Public Class Download
        Public Function DownloadFile(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal localFileName As String, ByVal resumeDownload As Boolean) As Boolean
            Throw New NotImplementedException("Cloud storage issue")
        End Function
    End Class
End Namespace

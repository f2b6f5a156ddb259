' Stand-in for SprightlySoftAWS.S3.Upload (SprightlySoft AWS component): sends a file as an S3 object.
Namespace SprightlySoftAWS.S3
    Public Class Upload
        Public Function UploadFile(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal localFileName As String) As Boolean
            Throw New NotImplementedException("Cloud storage issue")
        End Function
    End Class
End Namespace

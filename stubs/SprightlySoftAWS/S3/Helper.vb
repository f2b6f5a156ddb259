' Stand-in for SprightlySoftAWS.S3.Helper (SprightlySoft AWS component): S3 link and encoding helpers.
Namespace SprightlySoftAWS.S3
    Public Class Helper
        ''' <summary>
        ''' A GET link signed in its query string, valid until expires.
        ''' </summary>
        Public Function BuildExpiresURL(ByVal useSSL As Boolean, ByVal requestEndPoint As String, ByVal bucketName As String, ByVal keyName As String, ByVal queryString As String, ByVal expires As Date, ByVal awsAccessKeyId As String, ByVal awsSecretAccessKey As String) As String
            Throw New NotImplementedException("Cloud storage issue")
        End Function

        Public Function StringToBase64(ByVal text As String) As String
            Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
        End Function
    End Class
End Namespace

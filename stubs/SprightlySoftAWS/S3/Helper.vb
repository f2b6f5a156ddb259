' Stand-in for SprightlySoftAWS.S3.Helper (SprightlySoft AWS component): S3 link and encoding helpers.
Namespace SprightlySoftAWS.S3
    Public Class Helper
        ''' <summary>
        ''' A GET link signed in its query string (AWSAccessKeyId, Expires, Signature), valid until
        ''' expires. The query (e.g. response-content-disposition) is added as given and signed with it.
        ''' </summary>
        Public Function BuildExpiresURL(ByVal useSSL As Boolean, ByVal requestEndPoint As String, ByVal bucketName As String, ByVal keyName As String, ByVal queryString As String, ByVal expires As Date, ByVal awsAccessKeyId As String, ByVal awsSecretAccessKey As String) As String
            Dim url As String = New REST().BuildS3RequestURL(useSSL, requestEndPoint, bucketName, keyName, queryString)
            Dim seconds As Long = CLng((expires.ToUniversalTime() - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
            Dim toSign As String = "GET" & vbLf & vbLf & vbLf & seconds & vbLf & REST.CanonicalResource(url)
            Return url & If(queryString.Length > 0, "&", "?") & "AWSAccessKeyId=" & Uri.EscapeDataString(awsAccessKeyId) & "&Expires=" & seconds & "&Signature=" & Uri.EscapeDataString(REST.Sign(toSign, awsSecretAccessKey))
        End Function

        Public Function StringToBase64(ByVal text As String) As String
            Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
        End Function
    End Class
End Namespace

' Stand-in for SprightlySoftAWS.REST (SprightlySoft AWS component): signed REST requests to Amazon S3.
Namespace SprightlySoftAWS
    Public Class REST
        ''' <summary>
        ''' HTTP status of the last request.
        ''' </summary>
        Public ReadOnly Property ResponseStatusCode As Integer

        Public Function BuildS3RequestURL(ByVal useSSL As Boolean, ByVal requestEndPoint As String, ByVal bucketName As String, ByVal keyName As String, ByVal queryString As String) As String
            Throw New NotImplementedException("Cloud storage issue")
        End Function

        Public Function GetS3AuthorizationValue(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal awsAccessKeyId As String, ByVal awsSecretAccessKey As String) As String
            Throw New NotImplementedException("Cloud storage issue")
        End Function

        ''' <summary>
        ''' True on a 2xx answer, False otherwise.
        ''' </summary>
        Public Function MakeRequest(ByVal requestURL As String, ByVal requestMethod As String, ByVal extraRequestHeaders As Dictionary(Of String, String), ByVal sendData As String) As Boolean
            Throw New NotImplementedException("Cloud storage issue")
        End Function
    End Class
End Namespace

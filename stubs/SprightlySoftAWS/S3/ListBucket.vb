' Stand-in for SprightlySoftAWS.S3.ListBucket (SprightlySoft AWS component): lists the objects of an S3 bucket.
Namespace SprightlySoftAWS.S3
    Public Class ListBucket
        Public Class BucketItemObject
            Public DisplayName As String = ""
            Public IsFolder As Boolean
            Public LastModified As Date
            Public Size As Long
        End Class

        ''' <summary>
        ''' BucketItemObject entries of the last listing.
        ''' </summary>
        Public ReadOnly Property BucketItemsArrayList As New ArrayList

        Public Function ListBucket(ByVal useSSL As Boolean, ByVal requestEndPoint As String, ByVal bucketName As String, ByVal delimiter As String, ByVal prefix As String, ByVal awsAccessKeyId As String, ByVal awsSecretAccessKey As String) As Boolean
            Throw New NotImplementedException("Cloud storage issue")
        End Function
    End Class
End Namespace

Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The company's own S3 storage, for server types from WebDAV.ServerType.DORLEMEX_AMAZON_BASE on:
''' the storage's endpoint (app setting DORLEMEXAmazonURL) and keys (DORLEMEXAmazonAuthToken, encrypted
''' as AmazonWebDAV.encryptAccessKey gives them), one bucket a server type (DORLEMEXAmazonBuckets, a
''' comma list from the base type on), and in it one folder a company.
''' </summary>
Public Class DORLEMEXAmazonWebDAV
    Inherits AmazonWebDAV

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
    End Sub

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
    End Sub

    ''' <summary>
    ''' The bucket of the server type; "" for a type the setting does not list.
    ''' </summary>
    Public Shared Function getDORLEMEXBucketName(ByVal type As WebDAV.ServerType) As String
        Dim buckets As String() = setting("DORLEMEXAmazonBuckets", "").Split(","c)
        Dim i As Integer = type - WebDAV.ServerType.DORLEMEX_AMAZON_BASE
        If i < 0 Or i >= buckets.Length Then Return ""
        Return buckets(i).Trim()
    End Function

    Public Overrides ReadOnly Property URL As String
        Get
            Return setting("DORLEMEXAmazonURL", "s3.amazonaws.com")
        End Get
    End Property

    ''' <summary>
    ''' The company's folder in the shared bucket.
    ''' </summary>
    Public ReadOnly Property pathPrefix As String
        Get
            Return companyKey.ToString()
        End Get
    End Property

    Protected Overrides Function keyName(ByVal path As String) As String
        Return u.EndsWith(pathPrefix, "/") & path
    End Function

    ''' <summary>
    ''' The keys are the storage's own, not the server row's.
    ''' </summary>
    Public Overrides Sub splitAccessKeys(Optional ByVal tokenIn As String = "")
        If tokenIn = "" Then tokenIn = u.Decrypt(setting("DORLEMEXAmazonAuthToken", ""), True, False)
        MyBase.splitAccessKeys(tokenIn)
    End Sub

    Protected Overrides Function authenticate() As Boolean
        MyBase.authenticate()
        bucketName = getDORLEMEXBucketName(serverOptions.type)
        Return bucketName.Length > 0
    End Function
End Class

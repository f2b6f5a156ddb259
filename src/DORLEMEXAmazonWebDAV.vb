Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The company's own S3 storage, for server types from WebDAV.ServerType.DORLEMEX_AMAZON_BASE on.
''' </summary>
Public Class DORLEMEXAmazonWebDAV
    Inherits AmazonWebDAV

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
    End Sub

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
    End Sub

    Public Shared Function getDORLEMEXBucketName(ByVal type As WebDAV.ServerType) As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    ''' <summary>
    ''' The company's folder in the shared bucket.
    ''' </summary>
    Public ReadOnly Property pathPrefix As String
        Get
            Throw New NotImplementedException("Cloud storage issue")
        End Get
    End Property
End Class

Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The Dropbox backend (server type DROPBOX).
''' </summary>
Public Class DropBoxWebDAV
    Inherits ThirdPartyWebDAV

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
    End Sub

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
    End Sub

    Protected Overrides Function authenticate() As Boolean
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Function getThumbnailURLs(ByVal path As String, ByVal item As ASObject, ByVal iconSize As String) As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Function getUploadURL(ByVal path As String) As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function formatPath(ByVal path As String, Optional ByVal id As String = "") As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function getFolderItems(ByVal path As String, Optional ByVal createMissingFolder As Boolean = True, Optional ByVal ignoreGeneralErrors As Boolean = False) As Array
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function newFolder(ByVal path As String, ByVal folderName As String, Optional ByVal relativePath As Boolean = True, Optional ByVal ignoreError As Boolean = False) As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Protected Overrides Function internalMoveCopy(ByVal mode As moveCopyMode, ByVal type As String, ByVal srcPath As String, ByVal newPath As String, Optional ByVal itemName As String = "", Optional ByVal overwrite As WebDAV.OverwriteOption = WebDAV.OverwriteOption.DO_NOT_OVERWRITE, Optional ByVal deep As Boolean = True, Optional ByVal relativePath As Boolean = True) As InternalMoveCopyResponse
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function deleteFile(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function deleteFolder(ByVal path As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function renameFile(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function renameFolder(ByVal path As String, ByVal newName As String, Optional ByVal relativePath As Boolean = True) As Boolean
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function getAttachmentList(Optional ByVal entity As String = "", Optional ByVal entityKey As String = "") As Array
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function getAttachmentURL(ByVal path As String, ByVal fileName As String, ByVal fileID As String) As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Sub clearReviewFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long)
        Throw New NotImplementedException("Cloud storage issue")
    End Sub

    Public Overrides Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function getReviewRoundFileURL(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal fileName As String, Optional ByVal inSourceFolder As Boolean = False, Optional ByVal includeExtension As Boolean = False, Optional ByRef metadata As ASObject = Nothing) As String
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Function search(ByVal searchText As String, Optional ByVal searchAllProjects As Boolean = False) As Array
        Throw New NotImplementedException("Cloud storage issue")
    End Function

    Public Overrides Sub renameClient(ByVal oldClientNode As String, ByVal newClientNode As String)
        Throw New NotImplementedException("Cloud storage issue")
    End Sub
End Class

Imports com.TheSilentGroup.Fluorine

''' <summary>
''' Base of the cloud backends (Box, Amazon S3, Dropbox). It signs in through authenticate as soon
''' as it is built, and implements IReview for them: a backend names with Implements only the
''' members it adds.
''' </summary>
Public MustInherit Class ThirdPartyWebDAV
    Inherits WebDAVBase
    Implements IReview

    Protected d As New DAL
    ''' <summary>
    ''' BoxWebDAV.vb:755 uses f as the loop variable of a walk over folder children. This hides
    ''' WebDAVBase.f (Functions), which no cloud backend uses.
    ''' </summary>
    Protected Shadows f As WebDAVListItem

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByVal serverOptions As WebDAVServerOptions, Optional ByRef response As ASObject = Nothing)
        MyBase.New(userKey, companyKey, server, serverOptions, response)
        authenticate()
    End Sub

    Public Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByRef server As HttpServerUtility, ByRef response As ASObject, ByVal projectKey As Long, ByVal serverOptions As WebDAVServerOptions, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "", Optional ByVal clientID As String = "", Optional ByVal clientName As String = "", Optional ByVal projectFilesArchived As Short = -1)
        MyBase.New(userKey, companyKey, server, response, projectKey, serverOptions, projectNumber, projectName, clientID, clientName, projectFilesArchived)
        authenticate()
    End Sub

    ''' <summary>
    ''' Loads the backend's credentials; False when none could be had.
    ''' </summary>
    Protected MustOverride Function authenticate() As Boolean

    Protected Overrides Sub writeToLog(ByVal msg As String)
        log(msg)
    End Sub

    ''' <summary>
    ''' The app setting, or defaultValue when it is not set (the cloud services' addresses).
    ''' </summary>
    Protected Shared Function setting(ByVal key As String, ByVal defaultValue As String) As String
        Dim u As New Utilities
        Return u.OverrideBlank(u.GetAppSetting(key), defaultValue)
    End Function

    Protected Shared Sub log(ByVal msg As String)
        Dim u As New Utilities
        u.logDebug(msg)
    End Sub

    ''' <summary>
    ''' The path under the project root; without a root the path is used as given.
    ''' </summary>
    Public Overrides Function setPath(ByVal path As String) As String
        If rootPath.Length > 0 Then Return u.EndsWith(rootPath, "/") & path
        Return path
    End Function

    ''' <summary>
    ''' The child of folder with that name and type, or Nothing. Names are compared without regard
    ''' to case, as the cloud stores treat them.
    ''' </summary>
    Protected Function getItem(ByVal folder As WebDAVListItem, ByVal name As String, ByVal type As WebDAVListItem.ListItemType) As WebDAVListItem
        If folder Is Nothing OrElse Not folder.hasChildren Then Return Nothing
        For Each item As WebDAVListItem In folder.children
            If item.type = type AndAlso String.Equals(item.name, name, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return Nothing
    End Function

#Region "IReview"
    ' The backends write the review members below as public members of their own, most without
    ' Implements; each interface call here is handed on to that member of the backend, by name.

    ''' <summary>
    ''' "" when the server lists the root, else the error.
    ''' </summary>
    Private Function reviewTestServer() As String Implements IReview.testServer
        Try
            getFolderItems("", False, False)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub reviewClearFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) Implements IReview.clearReviewFolder
        clearReviewFolder(reviewDeliverableKey, reviewRoundKey)
    End Sub

    Private Function reviewGenerateFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse Implements IReview.generateReviewFile
        Return generateReviewFile(reviewDeliverableKey, reviewRoundKey, filePath, isURL, reviewRoundFileKey, prevResponse)
    End Function

    Private Function reviewGetRoundFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) As WebDAVListItem Implements IReview.getRoundFolder
        Return CObj(Me).getRoundFolder(reviewDeliverableKey, reviewRoundKey)
    End Function

    Private Function reviewCreateSourceFolder(ByVal roundFolder As WebDAVListItem) As String Implements IReview.createSourceFolder
        Return CObj(Me).createSourceFolder(roundFolder)
    End Function

    Private Function reviewCopyFileToSource(ByVal filePath As String, ByVal sourceFolderID As String, ByVal reviewRoundFileKey As Long) As String Implements IReview.copyReviewFileToSource
        Return CObj(Me).copyReviewFileToSource(filePath, sourceFolderID, reviewRoundFileKey)
    End Function

    Private Sub reviewCopySourceFileToRound(ByVal roundFolder As WebDAVListItem, ByVal sourceFileID As String, ByVal newFileName As String) Implements IReview.copySourceFileToRound
        CObj(Me).copySourceFileToRound(roundFolder, sourceFileID, newFileName)
    End Sub

    Private Function reviewSourceFileDownloadURL(ByVal sourceFileID As String, Optional ByVal isForDeliverable As Boolean = False) As String Implements IReview.sourceFileDownloadURL
        Return CObj(Me).sourceFileDownloadURL(sourceFileID, isForDeliverable)
    End Function

    Private Function reviewSourceFileDownload(ByVal sourceFileID As String, ByVal localFilePath As String) As Boolean Implements IReview.sourceFileDownload
        Return CObj(Me).sourceFileDownload(sourceFileID, localFilePath)
    End Function

    Private ReadOnly Property reviewClassPerformsDownload As Boolean Implements IReview.classPerformsDownload
        Get
            Return CObj(Me).classPerformsDownload
        End Get
    End Property

    Private ReadOnly Property reviewClassPerformsUpload As Boolean Implements IReview.classPerformsUpload
        Get
            Return CObj(Me).classPerformsUpload
        End Get
    End Property

    Private Function reviewUpload(ByVal roundFolderID As String, ByVal localFilePath As String) As Boolean Implements IReview.reviewFileUpload
        Return CObj(Me).reviewFileUpload(roundFolderID, localFilePath)
    End Function

    Private Function reviewUploadURL(ByVal roundFolderID As String) As String Implements IReview.reviewFileUploadURL
        Return CObj(Me).reviewFileUploadURL(roundFolderID)
    End Function

    Private Sub reviewAppendError(ByVal message As String) Implements IReview.appendError, IReview.appendReviewError
        appendError(message, "", 0, "")
    End Sub
#End Region
End Class

''' <summary>
''' What the review-file pipeline (WebDAVReview) needs from a storage backend.
''' </summary>
Public Interface IReview
    Function testServer() As String
    Sub clearReviewFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long)
    ''' <summary>
    ''' Gets the previous call's GenerateReviewResponse and returns a GenerateReviewResponse with
    ''' fileText, errorMessage, fileCount and reviewRoundFileKey for one deliverable file.
    ''' </summary>
    Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse) As GenerateReviewResponse
    ''' <summary>
    ''' The WebDAVListItem returned here is the type that createSourceFolder and
    ''' copySourceFileToRound take, so a round folder found by deliverable and round key can be
    ''' handed on to both.
    ''' </summary>
    Function getRoundFolder(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long) As WebDAVListItem
    Function createSourceFolder(ByVal roundFolder As WebDAVListItem) As String
    Function copyReviewFileToSource(ByVal filePath As String, ByVal sourceFolderID As String, ByVal reviewRoundFileKey As Long) As String
    Sub copySourceFileToRound(ByVal roundFolder As WebDAVListItem, ByVal sourceFileID As String, ByVal newFileName As String)
    ''' <summary>
    ''' Leaving out isForDeliverable passes False.
    ''' </summary>
    Function sourceFileDownloadURL(ByVal sourceFileID As String, Optional ByVal isForDeliverable As Boolean = False) As String
    Function sourceFileDownload(ByVal sourceFileID As String, ByVal localFilePath As String) As Boolean
    ReadOnly Property classPerformsDownload As Boolean
    ReadOnly Property classPerformsUpload As Boolean
    ''' <summary>
    ''' Takes the folder as a String ID, while copySourceFileToRound takes a WebDAVListItem.
    ''' </summary>
    Function reviewFileUpload(ByVal roundFolderID As String, ByVal localFilePath As String) As Boolean
    Function reviewFileUploadURL(ByVal roundFolderID As String) As String
    Sub appendError(ByVal message As String)
    ''' <summary>
    ''' The same as appendError; AmazonWebDAV names it so.
    ''' </summary>
    Sub appendReviewError(ByVal message As String)
End Interface

''' <summary>
''' The review-file pipeline shared by the backends, working through their IReview members: the
''' deliverable's file is copied into the round's source folder, and from there into the round
''' under the round file's key, where the reviewers' viewer finds it. A website is reviewed at its
''' address. Review images are not rendered (no such engine here): the round holds the file itself.
''' </summary>
Public Class WebDAVReview
    Private owner As IReview

    Public Sub New(ByVal owner As IReview)
        Me.owner = owner
    End Sub

    Public Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse, ByVal generateImages As Boolean) As GenerateReviewResponse
        Dim roundFolder As WebDAVListItem = owner.getRoundFolder(reviewDeliverableKey, reviewRoundKey)
        If roundFolder Is Nothing Then Return failed("Unable to get the review round folder")
        If isURL Then Return New GenerateReviewResponse(filePath, "", 1, reviewRoundFileKey)
        Dim sourceFolderID As String = owner.createSourceFolder(roundFolder)
        If sourceFolderID.Length = 0 Then Return failed("Unable to create the review source folder")
        Dim sourceFileID As String = owner.copyReviewFileToSource(filePath, sourceFolderID, reviewRoundFileKey)
        If sourceFileID.Length = 0 Then Return failed("Unable to copy " & filePath & " for review")
        Dim fileName As String = reviewRoundFileKey.ToString() & "_" & filePath.Substring(filePath.LastIndexOf("/"c) + 1)
        owner.copySourceFileToRound(roundFolder, sourceFileID, fileName)
        Return New GenerateReviewResponse(fileName, "", 1, reviewRoundFileKey)
    End Function

    Private Function failed(ByVal message As String) As GenerateReviewResponse
        owner.appendError(message)
        Return New GenerateReviewResponse("", message, 1, 0)
    End Function
End Class

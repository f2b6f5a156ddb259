''' <summary>
''' The review-file pipeline shared by the backends, working through their IReview members.
''' </summary>
Public Class WebDAVReview
    Private owner As IReview

    Public Sub New(ByVal owner As IReview)
        Me.owner = owner
    End Sub

    Public Function generateReviewFile(ByVal reviewDeliverableKey As Long, ByVal reviewRoundKey As Long, ByVal filePath As String, ByVal isURL As Boolean, ByVal reviewRoundFileKey As Long, ByVal prevResponse As GenerateReviewResponse, ByVal generateImages As Boolean) As GenerateReviewResponse
        Throw New NotImplementedException("File storage issue")
    End Function
End Class

''' <summary>
''' Result of generating the review files of one deliverable file.
''' </summary>
Public Class GenerateReviewResponse
    Public fileText As String = ""
    Public errorMessage As String = ""
    Public fileCount As Integer
    Public reviewRoundFileKey As Long

    Public Sub New()
    End Sub

    Public Sub New(ByVal fileText As String, ByVal errorMessage As String, ByVal fileCount As Integer, ByVal reviewRoundFileKey As Long)
        Me.fileText = fileText
        Me.errorMessage = errorMessage
        Me.fileCount = fileCount
        Me.reviewRoundFileKey = reviewRoundFileKey
    End Sub
End Class

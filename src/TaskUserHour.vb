''' <summary>
''' The per-user assignment hour buckets of a project (Functions.recalcProjectAssignmentBuckets).
''' </summary>
Public Class TaskUserHour

    Public Shared Sub recalcProjectBuckets(ByVal projectKey As Long, ByVal companyKey As Long, ByVal userKey As Long, ByVal forceRecalc As Boolean, ByVal flag As Boolean, ByVal text As String)
        Throw New NotImplementedException("Helper library issue (J103)")
    End Sub

End Class

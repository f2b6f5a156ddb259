''' <summary>
''' Re-plans a project's task dates (Functions.RescheduleProject).
''' </summary>
Public Class ScheduleMgr

    Public Sub ScheduleProject(ByVal projectKey As Long, ByVal setBudgetTaskKeys As Boolean)
        Throw New NotImplementedException("Helper library issue (J103)")
    End Sub

End Class

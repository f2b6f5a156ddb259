''' <summary>
''' The per-user assignment hour buckets of a project (Functions.recalcProjectAssignmentBuckets): each
''' assignment's hours spread evenly over the working days of its task's planned dates, one
''' tTaskUserHour row a day.
''' </summary>
Public Class TaskUserHour

    ''' <summary>
    ''' Without forceRecalc an assignment whose buckets already hold its hours from the task's first to
    ''' its last working day is left as it is. Working days are the schedule's (ScheduleMgr.IsWorkDay),
    ''' every day for a task that works any day, the plan start when no day of the plan is one. userKey
    ''' and the last two arguments are not read.
    ''' </summary>
    Public Shared Sub recalcProjectBuckets(ByVal projectKey As Long, ByVal companyKey As Long, ByVal userKey As Long, ByVal forceRecalc As Boolean, ByVal flag As Boolean, ByVal text As String)
        Dim d As New DAL
        Dim u As New Utilities
        Dim sched As New ScheduleMgr

        d.AddParameter("@ProjectKey", projectKey)
        For Each dr As DataRow In d.ExecuteDataTable("sptTaskUserGetProjectBuckets").Rows
            If IsDBNull(dr("PlanStart")) Or IsDBNull(dr("PlanComplete")) Then Continue For
            Dim days As New List(Of Date)
            Dim day As Date = CDate(dr("PlanStart")).Date
            Do Until day > CDate(dr("PlanComplete"))
                If u.DBBool(dr("WorkAnyDay")) OrElse sched.IsWorkDay(projectKey, companyKey, day) Then days.Add(day)
                day = day.AddDays(1)
            Loop
            If days.Count = 0 Then days.Add(CDate(dr("PlanStart")).Date)
            Dim hours As Double = u.OverrideNull(dr("Hours"), 0.0)
            If Not forceRecalc AndAlso u.OverrideNull(dr("BucketHours"), -1.0) = hours _
                AndAlso u.OverrideNull(dr("FirstDay"), Date.MinValue) = days(0) AndAlso u.OverrideNull(dr("LastDay"), Date.MinValue) = days(days.Count - 1) Then Continue For

            d.RemoveParameters()
            d.AddParameter("@TaskUserKey", dr("TaskUserKey"))
            d.ExecNonQuery("sptTaskUserHourDelete")
            ' Rounded to the hundredth; the last day takes what rounding leaves.
            Dim perDay As Double = Math.Round(hours / days.Count, 2)
            For i As Integer = 0 To days.Count - 1
                d.RemoveParameters()
                d.AddParameter("@TaskUserKey", dr("TaskUserKey"))
                d.AddParameter("@UserKey", dr("UserKey"))
                d.AddParameter("@WorkDate", days(i))
                d.AddParameter("@Hours", If(i = days.Count - 1, Math.Round(hours - perDay * i, 2), perDay))
                d.ExecNonQuery("sptTaskUserHourInsert")
            Next
        Next
    End Sub

End Class

Imports System.Globalization

''' <summary>
''' Re-plans a project's task dates (Functions.RescheduleProject) over TaskMgr nodes. Each task starts
''' on the first working day after its predecessors end, plus their lag (working days, or weeks when
''' the weeks flag is set), lasts its duration in working days and keeps its constraint; actual dates
''' stand; a summary task spans its children, whose predecessors include the summary's. Working days
''' are the project's workdays that are no company block-out day (Functions.ValidProjectDate and
''' ValidCompanyDate), or every day for a task that works any day. Constraints (tTask.TaskConstraint):
''' 0 as soon as possible, 1 must start on, 2 start no earlier than, 3 must finish on, 4 finish no
''' later than the constraint date, 5 start on the weekday ConstraintDayOfTheWeek (1 Sunday to 7).
''' </summary>
Public Class ScheduleMgr
    Private d As New DAL
    Private u As New Utilities
    Private f As New Functions
    Private tasks As New Hashtable
    Private order As New ArrayList
    Private workDays As New Hashtable
    Private lProjectKey As Long
    Private lCompanyKey As Long
    Private dteProjectStart As Date

    Public Sub ScheduleProject(ByVal projectKey As Long, ByVal setBudgetTaskKeys As Boolean)
        Load(projectKey)
        For Each t As TaskMgr In order
            Schedule(t)
        Next
        For Each t As TaskMgr In order
            If setBudgetTaskKeys Then t.sBudgetTaskKey = BudgetTaskKey(t)
            d.RemoveParameters()
            d.AddParameter("@TaskKey", t.lTaskKey)
            d.AddParameter("@PlanStart", u.DBValue(t.sPlanStart))
            d.AddParameter("@PlanComplete", u.DBValue(t.sPlanComplete))
            d.AddParameter("@PredecessorsComplete", u.DBBoolValue(t.bPredecessorsComplete))
            d.AddParameter("@SetBudgetTaskKey", u.DBBoolValue(setBudgetTaskKeys))
            d.AddParameter("@BudgetTaskKey", u.DBValue(t.sBudgetTaskKey))
            d.ExecNonQuery("sptTaskUpdateSchedule")
        Next
    End Sub

    ''' <summary>
    ''' The tasks (column TaskKey) that follow taskKey, are not complete and whose predecessors are all
    ''' complete now: their assignees may start.
    ''' </summary>
    Public Function GetNotificationDV(ByVal projectKey As Long, ByVal taskKey As Long) As DataView
        If projectKey <> lProjectKey Then Load(projectKey)
        Dim dt As New DataTable
        dt.Columns.Add("TaskKey", GetType(Long))
        For Each t As TaskMgr In order
            If t.bPredecessorsComplete And t.iPercComp < 100 Then
                For Each p As TaskMgr.Predecessor In t.alEffPreds
                    If p.sPredKey = taskKey.ToString Then
                        dt.Rows.Add(t.lTaskKey)
                        Exit For
                    End If
                Next
            End If
        Next
        Return New DataView(dt)
    End Function

    ''' <summary>Whether the day is a working day of the project and its company.</summary>
    Public Function IsWorkDay(ByVal projectKey As Long, ByVal companyKey As Long, ByVal day As Date) As Boolean
        Dim key As String = projectKey & "|" & companyKey & "|" & day.ToString("yyyyMMdd")
        If Not workDays.ContainsKey(key) Then workDays(key) = f.ValidProjectDate(projectKey, day) AndAlso f.ValidCompanyDate(companyKey, day)
        Return workDays(key)
    End Function

    ' The project's tasks (first result) and predecessors (second), with the effective predecessors:
    ' a task's own and those of every summary task above it.
    Private Sub Load(ByVal projectKey As Long)
        tasks.Clear()
        order.Clear()
        lProjectKey = projectKey
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", projectKey)
        Dim ds As DataSet = d.ExecuteDataset("sptTaskGetScheduleList")
        For Each dr As DataRow In ds.Tables(0).Rows
            Dim t As New TaskMgr
            t.lTaskKey = dr("TaskKey")
            t.sKey = t.lTaskKey.ToString
            t.sParentKey = u.OverrideNull(dr("SummaryTaskKey"), "")
            t.iTaskConstraint = u.OverrideNull(dr("TaskConstraint"), 0)
            t.iConstraintDayOfTheWeek = u.OverrideNull(dr("ConstraintDayOfTheWeek"), 0)
            t.sConstraintDate = DateText(dr("ConstraintDate"))
            t.lDuration = u.OverrideNull(dr("PlanDuration"), 1)
            t.sPlanStart = DateText(dr("PlanStart"))
            t.sPlanComplete = DateText(dr("PlanComplete"))
            t.sActStart = DateText(dr("ActStart"))
            t.sActComplete = DateText(dr("ActComplete"))
            t.iPercComp = u.OverrideNull(dr("PercComp"), 0)
            t.bWorkAnyDay = u.DBBool(dr("WorkAnyDay"))
            t.iScheduleTask = u.OverrideNull(dr("ScheduleTask"), 1)
            t.iTrackBudget = u.OverrideNull(dr("TrackBudget"), 0)
            t.iProjectOrder = u.OverrideNull(dr("ProjectOrder"), 0)
            lCompanyKey = dr("CompanyKey")
            dteProjectStart = u.OverrideNull(dr("ProjectStart"), Today).Date
            tasks(t.sKey) = t
            order.Add(t)
        Next
        For Each dr As DataRow In ds.Tables(1).Rows
            If tasks.ContainsKey(dr("TaskKey").ToString) Then tasks(dr("TaskKey").ToString).AddPredecessor(dr("PredecessorKey").ToString, u.OverrideNull(dr("Lag"), 0), u.OverrideNull(dr("InWeeks"), 0))
        Next
        For Each t As TaskMgr In order
            If tasks.ContainsKey(t.sParentKey) Then
                tasks(t.sParentKey).bParent = True
                tasks(t.sParentKey).alChildren.Add(t)
            End If
        Next
        For Each t As TaskMgr In order
            Dim a As TaskMgr = t
            Do While a IsNot Nothing
                For Each p As TaskMgr.Predecessor In a.alPreds
                    t.AddPredecessor(p.sPredKey, p.lLag, p.lInWeeks, True)
                Next
                a = tasks(a.sParentKey)
            Loop
            t.bPredecessorsComplete = True
            For Each p As TaskMgr.Predecessor In t.alEffPreds
                If tasks.ContainsKey(p.sPredKey) AndAlso tasks(p.sPredKey).iPercComp < 100 Then t.bPredecessorsComplete = False
            Next
        Next
    End Sub

    Private Sub Schedule(ByVal t As TaskMgr)
        If t.bScheduled Then Return
        ' Marked first, so that a loop of predecessors ends.
        t.bScheduled = True
        If t.bParent Then
            Dim first, last As Date
            For Each c As TaskMgr In t.alChildren
                Schedule(c)
                If c.sPlanStart <> "" AndAlso (first = Nothing OrElse ToDate(c.sPlanStart) < first) Then first = ToDate(c.sPlanStart)
                If c.sPlanComplete <> "" AndAlso ToDate(c.sPlanComplete) > last Then last = ToDate(c.sPlanComplete)
            Next
            If first <> Nothing Then t.sPlanStart = DateText(first)
            If last <> Nothing Then t.sPlanComplete = DateText(last)
            Return
        End If
        If t.iScheduleTask = 0 Then Return

        Dim start As Date = dteProjectStart
        For Each p As TaskMgr.Predecessor In t.alEffPreds
            Dim pred As TaskMgr = tasks(p.sPredKey)
            If pred Is Nothing Then Continue For
            Schedule(pred)
            If pred.sPlanComplete = "" Then Continue For
            Dim after As Date
            If p.lInWeeks <> 0 Then
                after = WorkDay(ToDate(pred.sPlanComplete).AddDays(7 * p.lLag), 1, t)
            Else
                after = WorkDay(ToDate(pred.sPlanComplete), 1 + p.lLag, t)
            End If
            If after > start Then start = after
        Next
        start = WorkDay(start, 0, t)

        Dim days As Integer = Math.Max(t.lDuration, 1) - 1
        Dim constraintDate As Date = ToDate(t.sConstraintDate)
        Select Case If(t.sConstraintDate = "" And t.iTaskConstraint <> 5, 0, t.iTaskConstraint)
            Case 1
                start = constraintDate
            Case 2
                If constraintDate > start Then start = WorkDay(constraintDate, 0, t)
            Case 3
                start = WorkDay(constraintDate, -days, t)
            Case 4
                If WorkDay(start, days, t) > constraintDate Then start = WorkDay(constraintDate, -days, t)
            Case 5
                Do Until Weekday(start) = t.iConstraintDayOfTheWeek Or t.iConstraintDayOfTheWeek < 1 Or t.iConstraintDayOfTheWeek > 7
                    start = start.AddDays(1)
                Loop
        End Select
        If t.sActStart <> "" Then start = ToDate(t.sActStart)
        t.sPlanStart = DateText(start)
        t.sPlanComplete = If(t.sActComplete <> "", t.sActComplete, DateText(WorkDay(start, days, t)))
    End Sub

    ' The n-th working day after day (before it when n is negative); with n = 0, day itself when it is a
    ' working day, else the next one.
    Private Function WorkDay(ByVal day As Date, ByVal n As Long, ByVal t As TaskMgr) As Date
        Dim stepDays As Integer = If(n < 0, -1, 1)
        Do Until t.bWorkAnyDay OrElse IsWorkDay(lProjectKey, lCompanyKey, day)
            day = day.AddDays(stepDays)
        Loop
        For i As Long = 1 To Math.Abs(n)
            Do
                day = day.AddDays(stepDays)
            Loop Until t.bWorkAnyDay OrElse IsWorkDay(lProjectKey, lCompanyKey, day)
        Next
        Return day
    End Function

    ' The task itself or the nearest summary above it that tracks the budget.
    Private Function BudgetTaskKey(ByVal t As TaskMgr) As String
        Do While t IsNot Nothing
            If t.iTrackBudget = 1 Then Return t.sKey
            t = tasks(t.sParentKey)
        Loop
        Return ""
    End Function

    Private Function DateText(ByVal value As Object) As String
        If IsDBNull(value) OrElse value Is Nothing Then Return ""
        Return CDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    Private Function ToDate(ByVal text As String) As Date
        If text = "" Then Return Nothing
        Return Date.ParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

End Class

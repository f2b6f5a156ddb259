Namespace Calendar
    ''' <summary>
    ''' Expands one recurring event row (Freq, Interval, Su..Sa, ByMonthDay, BySetPos, ByMonth, RecurringEndType
    ''' "NoEndDate"/"Occurence"/"Date", RecurringCount, RecurringEndDate) into the occurrences that fall between
    ''' dteStartDate and dteEndDate (dates in the zone mlTimeZoneIndex). dtResult gets EventStart and EventEnd in the
    ''' row's own time; an occurrence that a child row of mdvEvents replaces (ParentKey, OriginalStart) is left out.
    ''' </summary>
    Public Class Recurrence
        Private u As New Utilities
        Public mdvEvents As DataView
        ''' <summary>
        ''' Zone passed to u.ToLocalTime. Only the range test in GetEvents uses it, so dteStartDate
        ''' and dteEndDate are read as local times in this zone.
        ''' </summary>
        Public mlTimeZoneIndex As Long
        Public dteStartDate As Date
        Public dteEndDate As Date
        ''' <summary>
        ''' Clear replaces this table and GetEvents only appends to it, so calls for several rows
        ''' accumulate here until Clear runs again.
        ''' </summary>
        Public dtResult As DataTable

        Public Sub New()
            Clear()
        End Sub

        Public Sub Clear()
            dtResult = New DataTable
            dtResult.Columns.Add("EventStart", GetType(Date))
            dtResult.Columns.Add("EventEnd", GetType(Date))
        End Sub

        Public Sub GetEvents(ByVal row As DataRowView)
            Dim start As Date = row("EventStart")
            Dim length As TimeSpan = CDate(row("EventEnd")) - start
            ' The walk runs from the first event's date up to and including lastDay. That is the
            ' day after dteEndDate, or the RecurringEndDate day when that is earlier; that day
            ' itself is still visited.
            Dim lastDay As Date = dteEndDate.AddDays(1)
            If u.OverrideNull(row("RecurringEndType")) = "Date" AndAlso Not IsDBNull(row("RecurringEndDate")) Then
                If CDate(row("RecurringEndDate")).Date < lastDay Then lastDay = CDate(row("RecurringEndDate")).Date
            End If
            Dim count As Integer = 0
            Dim day As Date = start.Date
            Do While day <= lastDay
                If Matches(row, start.Date, day) Then
                    count += 1
                    ' count numbers every matching day from the first event on, including days
                    ' before the range. Example: RecurringCount 3 on a daily series stops at the
                    ' fourth matching day (4 > 3). A null count reads as 0, so that end type
                    ' yields nothing.
                    If u.OverrideNull(row("RecurringEndType")) = "Occurence" AndAlso count > u.OverrideNull(row("RecurringCount"), 0) Then Exit Do
                    Dim occurrence As Date = day + start.TimeOfDay
                    Dim local As Date = u.ToLocalTime(occurrence, mlTimeZoneIndex)
                    ' Overlap test on local times: an occurrence is kept when its local start is
                    ' before dteEndDate and its local end is after dteStartDate. The row added
                    ' still holds the row's own time.
                    If local < dteEndDate AndAlso local + length > dteStartDate AndAlso Not Replaced(row, occurrence) Then
                        dtResult.Rows.Add(occurrence, occurrence + length)
                    End If
                End If
                day = day.AddDays(1)
            Loop
        End Sub

        Private Function Matches(ByVal row As DataRowView, ByVal start As Date, ByVal day As Date) As Boolean
            Dim interval As Integer = u.OverrideNull(row("Interval"), 0)
            ' A missing or zero Interval counts as 1 for weekly, monthly and yearly. DAILY uses
            ' interval itself, where 0 means weekdays only.
            Dim every As Integer = Math.Max(interval, 1)
            Select Case u.OverrideNull(row("Freq")).ToUpper
                Case "DAILY"
                    If interval > 0 Then Return (day - start).Days Mod interval = 0
                    Return day.DayOfWeek <> DayOfWeek.Saturday AndAlso day.DayOfWeek <> DayOfWeek.Sunday
                Case "WEEKLY"
                    ' Weeks count from the Sunday on or before the first event. A Wednesday start
                    ' and a Monday 12 days later are 15 days from that Sunday, which is week 2.
                    Dim weeks As Integer = (day - start.AddDays(-start.DayOfWeek)).Days \ 7
                    Return weeks Mod every = 0 AndAlso OnDay(row, day, start)
                Case "MONTHLY"
                    ' Calendar months between the two dates, ignoring days. A start in November
                    ' and a day in February of the next year give 12 + 2 - 11 = 3.
                    Dim months As Integer = (day.Year - start.Year) * 12 + day.Month - start.Month
                    Return months Mod every = 0 AndAlso InMonth(row, day, start)
                Case "YEARLY"
                    Dim byMonth As Integer = u.OverrideNull(row("ByMonth"), 0)
                    Return (day.Year - start.Year) Mod every = 0 AndAlso day.Month = If(byMonth > 0, byMonth, start.Month) AndAlso InMonth(row, day, start)
            End Select
            Return False
        End Function

        ' The day of the month by ByMonthDay, else the BySetPos-th (-1 last) of the month's days that the day flags name.
        Private Function InMonth(ByVal row As DataRowView, ByVal day As Date, ByVal start As Date) As Boolean
            Dim byMonthDay As Integer = u.OverrideNull(row("ByMonthDay"), 0)
            Dim bySetPos As Integer = u.OverrideNull(row("BySetPos"), 0)
            ' A ByMonthDay the month lacks, such as 31 in April, gives no occurrence that month.
            If byMonthDay > 0 Then Return day.Day = byMonthDay
            If bySetPos = 0 Then Return day.Day = start.Day
            Dim days As New List(Of Date)
            For d As Integer = 1 To Date.DaysInMonth(day.Year, day.Month)
                Dim candidate As New Date(day.Year, day.Month, d)
                If OnDay(row, candidate, start) Then days.Add(candidate)
            Next
            If days.Count = 0 Then Return False
            ' Example: BySetPos 2 with only Tu flagged matches the month's second Tuesday. A
            ' position past the list's end matches nothing.
            If bySetPos = -1 Then Return day = days(days.Count - 1)
            Return bySetPos <= days.Count AndAlso day = days(bySetPos - 1)
        End Function

        ' The day flags Su..Sa; with none set, the weekday of the first event.
        Private Function OnDay(ByVal row As DataRowView, ByVal day As Date, ByVal start As Date) As Boolean
            Dim flags() As String = {"Su", "Mo", "Tu", "We", "Th", "Fr", "Sa"}
            If flags.All(Function(f) u.OverrideNull(row(f), 0) = 0) Then Return day.DayOfWeek = start.DayOfWeek
            Return u.OverrideNull(row(flags(day.DayOfWeek)), 0) <> 0
        End Function

        Private Function Replaced(ByVal row As DataRowView, ByVal occurrence As Date) As Boolean
            If mdvEvents Is Nothing Then Return False
            For Each other As DataRowView In mdvEvents
                ' OriginalStart is compared with the occurrence in the row's own time, before zone
                ' conversion. mdvEvents is scanned in full for each occurrence.
                If u.OverrideNull(other("ParentKey"), 0) = u.OverrideNull(row("CalendarKey"), 0) AndAlso Not IsDBNull(other("OriginalStart")) AndAlso CDate(other("OriginalStart")) = occurrence Then Return True
            Next
            Return False
        End Function
    End Class
End Namespace

Imports com.TheSilentGroup.Fluorine

''' <summary>
''' A calendar manager usable outside a remoting request (ListManager.getBlockOutOnScheduleAll): it reads
''' the events of the calendars put on display, grouped by the user whose calendar holds them.
''' </summary>
Public Class MobileCalendarManager
    Private d As New DAL
    Private u As New Utilities
    Private companyKey As Long
    Private userKey As Long
    Private calendars As New Hashtable

    Public Sub New(ByVal companyKey As Long, ByVal userKey As Long, ByVal app As HttpApplicationState, ByVal callerName As String, ByVal timeZoneIndex As Integer, ByVal culture As Integer, ByVal flag1 As Boolean, ByVal text1 As String, ByVal text2 As String, ByVal flag2 As Boolean)
        Me.companyKey = companyKey
        Me.userKey = userKey
    End Sub

    ''' <summary>Puts the calendar (a row of its list) on display, or takes it off.</summary>
    Public Sub updateDisplayCalendar(ByVal calendarIDs As ArrayList, ByVal CMFolderKey As Long, ByVal display As Boolean, ByVal calendar As ASObject)
        If display Then
            If Not calendarIDs.Contains(CMFolderKey) Then calendarIDs.Add(CMFolderKey)
            calendars(CMFolderKey) = calendar
        Else
            calendarIDs.Remove(CMFolderKey)
            calendars.Remove(CMFolderKey)
        End If
    End Sub

    ''' <summary>
    ''' The events of the calendars from startDate to endDate as {userKey, events: [{data: event}]}, one entry a
    ''' calendar. specialBlockout reads each calendar's block-out events as the calendar screen does; otherwise
    ''' the calendar's events (only its block-out ones with blockOutOnly). The other flags are not read here.
    ''' </summary>
    Public Function getEvents(ByVal calendarIDs As Object(), ByVal startDate As Date, ByVal endDate As Date, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal blockOutOnly As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean, ByVal b8 As Boolean, ByVal specialBlockout As Boolean) As Array
        Dim result As New ArrayList
        For Each key As Long In calendarIDs
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@CMFolderKey", key)
            d.AddParameter("@StartDate", startDate)
            d.AddParameter("@EndDate", endDate)
            Dim dt As DataTable
            If specialBlockout Then
                dt = d.ExecuteDataTable("spCalendarManagerGetEventsForBlockout")
            Else
                d.AddParameter("@UserKey", userKey)
                If blockOutOnly Then d.AddParameter("@BlockOutOnly", 1)
                dt = d.ExecuteDataTable("spCalendarManagerGetEvents")
            End If

            Dim events As New ArrayList
            For Each row As DataRow In dt.Rows
                Dim item As New ASObject
                item("data") = u.getASObjectFromDataRow(row)
                events.Add(item)
            Next
            Dim entry As New ASObject
            entry("userKey") = If(calendars(key) Is Nothing, Nothing, calendars(key)("UserKey"))
            entry("events") = events.ToArray()
            result.Add(entry)
        Next
        Return result.ToArray()
    End Function

End Class

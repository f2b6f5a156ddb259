Imports com.TheSilentGroup.Fluorine

Namespace Sync
    ''' <summary>
    ''' One event, activity, task or form as loaded for sync and CalDAV: its row (eventData), and for an event
    ''' the user's rights on it and its attendees, as CalendarManager.getEvent answers. The row is data.table
    ''' for events and activities, data.task and data.form for the others; eventLoaded is False without one
    ''' (and eventData empty).
    ''' </summary>
    Public Class CalendarSyncEvent
        Public Enum enEventType
            calendar
            activity
            tasks
            forms
        End Enum

        Public Property eventType As enEventType
        Public Property eventLoaded As Boolean
        Public Property eventData As New ASObject
        Public Property calendarKey As Long
        Public Property UID As String = ""
        Public Property editLevel As Integer
        Public Property isPublic As Boolean
        Public Property attendeeStatus As Integer
        Public Property userCMFolderKey As Long
        Public Property actualFolderKey As Long
        Public Property attendees As DataTable
        Public Property attendeesArray As Array

        Private row As DataRow
        Private u As New Utilities

        Public Sub New(ByVal response As ASObject, ByVal userKey As Long, Optional ByVal eventType As enEventType = enEventType.calendar)
            Me.eventType = eventType
            attendees = RemoteObjectRequest.getDataTable(response, "attendees")
            attendeesArray = RemoteObjectRequest.getArrayFromDataTable(attendees)
            row = RemoteObjectRequest.getDataRow(response, {"table", "table", "task", "form"}(eventType))
            If row Is Nothing Then Return
            eventData = RemoteObjectRequest.getASObjectFromDataRow(row)
            eventLoaded = True
            calendarKey = u.OverrideNull(row({"CalendarKey", "ActivityKey", "TaskKey", "FormKey"}(eventType)), 0)
            UID = u.OverrideNull(getEventData("UID", ""))
            actualFolderKey = u.OverrideNull(getEventData("ActualFolderKey", 0), 0)
            editLevel = u.OverrideBlank(response("editLevel"), 0, "")
            isPublic = u.OverrideBlank(response("isPublic"), False, "")
            attendeeStatus = u.OverrideBlank(response("attendeeStatus"), 0, "")
            userCMFolderKey = u.OverrideBlank(response("userCMFolderKey"), 0, "")
        End Sub

        Public Function getEventData(ByVal name As String, ByVal defaultValue As Object) As Object
            If Not eventData.ContainsKey(name) Then Return defaultValue
            Return eventData(name)
        End Function

        ''' <summary>
        ''' The VEVENT text of this item through Sync.ICS, by its type; an exception of a series is written
        ''' with the series' start, so that its RECURRENCE-ID keeps the series' offset. An event's times are
        ''' written in timeZoneIndex (-1: its organizer's zone). "" when not loaded.
        ''' </summary>
        Public Function icsText(ByVal d As DAL, ByVal systemEmail As String, ByVal beginTag As Boolean, ByVal endTag As Boolean, ByVal includeRecurrenceID As Boolean, ByVal appendKeyToUID As Boolean, ByVal CMFolderKey As Long, ByVal parentEvent As CalendarSyncEvent, ByVal requestSource As String, Optional ByVal timeZoneIndex As Integer = -1) As String
            If Not eventLoaded Then Return ""
            Dim ics As New ICS(d, systemEmail)
            ics.includeRecurrenceID = includeRecurrenceID
            ics.appendKeyToUID = appendKeyToUID
            Select Case eventType
                Case enEventType.activity : Return ics.BuildActivityICS(row, beginTag, endTag)
                Case enEventType.tasks : Return ics.BuildTaskICS(row, beginTag, endTag)
                Case enEventType.forms : Return ics.BuildFormICS(row, beginTag, endTag)
            End Select
            Dim seriesStart As Date = #1/1/1900#
            If parentEvent IsNot Nothing Then seriesStart = parentEvent.getEventData("EventStart", seriesStart)
            Return ics.BuildICS(row, beginTag, endTag, timeZoneIndex, CMFolderKey, seriesStart, requestSource)
        End Function
    End Class
End Namespace

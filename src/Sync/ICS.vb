' Turns calendar records, parsed client events, activities, forms and tasks into iCalendar text
' held in msICS. Each public builder fills the shared DataRow mrowCalendar and the key and entity
' fields, then calls BuildData. BuildData writes the optional VCALENDAR header and VTIMEZONE, one
' VEVENT with organizer, attendees, exception dates and alarm, and the optional footer. Recurrence
' goes through GetSettings, which copies the row's Freq, Interval, By* and day columns into the
' protected fields that BuildRecurring or BuildRecurringV10 then turn into one RRULE line. Because
' msICS and those fields live on the instance, callers can chain several builds into one calendar
' by passing beginTag only on the first and endTag only on the last.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Xml


Namespace Sync
Public Class ICS
    Private d As DAL, u As New Utilities
    ''' <summary>
    ''' When True, every date line is written with TZID=GMT or VALUE=DATE and no local conversion,
    ''' and the VTIMEZONE block is a fixed GMT one. It is set by the constructor, or by getTimeZone
    ''' when the application has no time zone document.
    ''' </summary>
    Private alwaysGMT As Boolean
    ''' <summary>
    ''' Used as the MAILTO fallback for the organizer and for each attendee when the row supplies no
    ''' email.
    ''' </summary>
    Private msSystemEmail As String
    ''' <summary>
    ''' Positive values are calendar keys. BuildActivityICS stores the negated activity key so that
    ''' GetAttendees takes its activity branch and negates the key back.
    ''' </summary>
    Private mlCalendarKey As Long
    ''' <summary>
    ''' When this is "Organizer", GetOrganizer uses mlEntityKey directly as the user key instead of
    ''' looking the organizer up by calendar key.
    ''' </summary>
    Private msEntity As String = ""
    Private mlEntityKey As Long
    ''' <summary>
    ''' Set by the key-based BuildICS when the requested key differs from the previous one, which
    ''' forces LoadCalendarData to run.
    ''' </summary>
    Private mbLoadCalendarData As Boolean
    ''' <summary>
    ''' The single row that BuildData and every helper read. The synthetic builders create it from
    ''' an empty tCalendar-shaped query and overwrite the columns they need.
    ''' </summary>
    Private mrowCalendar As DataRow
    ''' <summary>
    ''' Passed to addDateLine as originalDate for RECURRENCE-ID. When it stays at 1/1/1900 no offset
    ''' adjustment happens.
    ''' </summary>
    Private parentOriginalEventStart As Date
    ''' <summary>
    ''' The output buffer. AddLine appends CRLF-terminated lines, and BuildData truncates it back to
    ''' its starting length on failure.
    ''' </summary>
    Private msICS As String = ""
    Private mbFileBuilt As Boolean
    Private msRecurString As String = ""
    ''' <summary>
    ''' These protected fields are filled by GetSettings from mrowCalendar and read by
    ''' BuildRecurring and BuildRecurringV10. They persist across builds on the same instance.
    ''' </summary>
    Protected mlPatternKey As Long
    Protected miEveryDay As Integer
    ''' <summary>
    ''' Holds the DAILY interval, or for a MONTHLY by-day rule the ByMonthDay value that becomes
    ''' BYMONTHDAY.
    ''' </summary>
    Protected miDays As Integer
    Protected miWeeks As Integer
    Protected mbEveryWeekDay As Boolean
    Protected msRecurRangeStart As String
    Protected miNoEndDate As Integer
    Protected miEndAfterDays As Integer = 0
    Protected msRecurRangeEndDate As String
    Protected msDayPattern As String
    Protected mbDayPattern As Boolean = False
    Protected mbDayPatternNumber As Boolean = False
    Protected mbDayPatternWeekday As Boolean = False
    Protected msWeekPattern As String
    Protected mbWeekPattern As Boolean = False
    Protected msMonthPattern As String
    Protected mbMonthPattern As Boolean = False
    Protected mbMonthDayPattern As Boolean = False
    Protected mbMonthWeekPattern As Boolean = False
    Protected msYearPattern As String
    Protected mbYearPattern As Boolean = False
    Protected mbYearDatePattern As Boolean = False
    Protected mbYearMonthPattern As Boolean = False
    Protected mbYearWeekPattern As Boolean = False
    Private Settings As New XmlDocument
    Private us As XmlElement
    Protected msSettings As String = "<settings></settings>"
    Protected miMonthDays As Integer
    Protected miRecurringCount As Integer
    Protected msRangeEnd As String
    Protected miPattern As Integer
    Protected mdteEventStart As DateTime
    Protected mdteEventEnd As Date
    Protected miDayofWeek As Integer
    Protected msDays As String
    Protected msMonthDays As String
    Protected miMonths As Integer
    Protected mbSettingsExist As Boolean = False
    Protected miYears As Integer
    Protected mbSunday As Boolean = False
    Protected mbMonday As Boolean = False
    Protected mbTuesday As Boolean = False
    Protected mbWednesday As Boolean = False
    Protected mbThursday As Boolean = False
    Protected mbFriday As Boolean = False
    Protected mbSaturday As Boolean = False
    Protected mlTimeZoneIndex As Long
    Protected mbRangeEndByDate As Boolean = False
    Protected mbRangeEndOccurence As Boolean = False
    Protected mbRangeNoEnd As Boolean
    ''' <summary>
    ''' Day-set code from GetSettings: 2 for all five weekdays, 3 for Sunday plus Saturday, 4 to 10
    ''' for a single day from Sunday to Saturday.
    ''' </summary>
    Protected miDayRange As Integer
    ''' <summary>
    ''' Week position from BySetPos, with -1 stored as 5. BuildRecurring maps 5 back to -1.
    ''' </summary>
    Protected miWeekRange As Integer
    Protected miMonthRange As Integer
    Protected msRangeEndType As String
    Protected miDay As Integer
    Protected mlCalendarTypeKey As Long
    Protected miEventLevel As Integer
    Protected mlParentKey As Long
    Protected miOldRecurring As Integer = 0
    Protected msLocalDate As String = ""

    ''' <summary>
    ''' The clientID value BuildData compares against. Value 1 adds the client-specific ALLDAY line
    ''' and uses an AALARM line instead of a VALARM block.
    ''' </summary>
    Private Enum appID
        funambol = 1
    End Enum

    ''' <summary>
    ''' Written as a single AddLine call, so the CRLFs embedded here plus AddLine's own CRLF give
    ''' one property per line.
    ''' </summary>
    Public Const VCALENDAR_HEADER As String = "BEGIN:VCALENDAR" & vbCrLf & _
                   "VERSION:2.0" & vbCrLf & _
                   "METHOD:PUBLISH" & vbCrLf & _
                   "PRODID:-//Creative Manager//Creative Manager//FN" & vbCrLf & _
                   "CALSCALE:GREGORIAN"

    Public Const VCALENDAR_FOOTER As String = "END:VCALENDAR"

    ''' <summary>
    ''' When False, child rows with a ParentKey get no RECURRENCE-ID line.
    ''' </summary>
    Public includeRecurrenceID As Boolean = True
    ''' <summary>
    ''' When True, the UID gets "_" and the CalendarKey appended. For example, UID "abc" with key 12
    ''' becomes "abc_12".
    ''' </summary>
    Public appendKeyToUID As Boolean = False

    Public Sub New(ByVal dIn As DAL, ByVal systemEmail As String, Optional ByVal alwaysGMT As Boolean = False)
        d = dIn
        msSystemEmail = systemEmail
        Me.alwaysGMT = alwaysGMT
    End Sub

    ''' <summary>
    ''' True only after the key-based BuildICS has completed BuildData without an exception.
    ''' </summary>
    Public ReadOnly Property FileBuilt As Boolean
        Get
            Return mbFileBuilt
        End Get
    End Property

    ''' <summary>
    ''' Returns msICS through u.ByteString. It reflects whatever the last build left in the buffer,
    ''' including output of the string-returning builders.
    ''' </summary>
    Public ReadOnly Property ICSData As Byte()
        Get
            Return u.ByteString(msICS)
        End Get
    End Property

    ''' <summary>
    ''' Clears msICS and FileBuilt first, so each call yields a standalone result. A failed load
    ''' returns early, leaving FileBuilt False and msICS empty.
    ''' </summary>
    Public Sub BuildICS(ByVal CalendarKey As Long, ByVal Entity As String, ByVal EntityKey As Long, Optional beginTag As Boolean = True, Optional endTag As Boolean = True, Optional timeZoneIndex As Integer = -1)

        'sync bug - initialize velues to make sure built reiteratively when device is calling this for multiple calendar records
        mbFileBuilt = False
        msICS = ""

        ' The comparison runs before mlCalendarKey is overwritten so that a changed key is
        ' detected. The same key with a row already cached skips the query.
        If CalendarKey <> mlCalendarKey Then mbLoadCalendarData = True
        mlCalendarKey = CalendarKey
        msEntity = Entity
        mlEntityKey = EntityKey
        ' The IsNothing test covers the first call on a new instance, where mrowCalendar has never
        ' been assigned.
        If mbLoadCalendarData Or IsNothing(mrowCalendar) Then
            If Not LoadCalendarData() Then
                Return
            End If
        End If
        If BuildData(beginTag, endTag, timeZoneIndex) = True Then mbFileBuilt = True

    End Sub


    ''' <summary>
    ''' Uses the caller's row directly and does not clear msICS, so the returned string holds
    ''' earlier output plus this event. That lets successive calls assemble one VCALENDAR.
    ''' </summary>
    Public Function BuildICS(ByVal row As DataRow, Optional beginTag As Boolean = True, Optional endTag As Boolean = True, Optional timeZoneIndex As Integer = -1, Optional CMFolderKey As Long = -1, Optional ByRef parentOriginalEventStart As Date = #1/1/1900#, Optional RequestSource As String = "") As String
        mrowCalendar = row
        Me.parentOriginalEventStart = parentOriginalEventStart
        ' mlCalendarKey is taken from the row because GetOrganizer and GetAttendees query by it.
        mlCalendarKey = u.OverrideNull(mrowCalendar("CalendarKey"), 0)

        ' ver10 and clientID keep their defaults here, so this path always uses BuildRecurring and
        ' the VALARM form. CMFolderKey and RequestSource only affect exception dates and
        ' DESCRIPTION.
        If BuildData(beginTag, endTag, timeZoneIndex, , , CMFolderKey, RequestSource) Then
            Return msICS
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Builds an event from parsed client data by writing each property into an empty
    ''' tCalendar-shaped row. It then calls BuildData with clientID 1, so the client-specific ALLDAY
    ''' and AALARM lines are used.
    ''' </summary>
    Public Function BuildICS(ByVal data As icsParserEventProperties, Optional ByVal timeZoneIndex As Integer = -1) As String
        msICS = ""
        ' The derived table of one row, LEFT JOINed on key -1, always yields exactly one row with
        ' every tCalendar column. The assignments below then fill it.
        mrowCalendar = d.ExecuteDataRow(CommandType.Text, "SELECT c.* FROM (SELECT CalendarKey = -1) a LEFT JOIN tCalendar c (NOLOCK) ON a.CalendarKey = c.CalendarKey")
        mrowCalendar("CalendarKey") = data.applicationItemKey

        ' All-day dates are stored unconverted. Timed values go through u.ToUTCTime because
        ' addDateLine later applies u.ToLocalTime with the same index on non-GMT output.
        If data.allDay = 1 Then
            mrowCalendar("EventStart") = data.eventStart
            mrowCalendar("EventEnd") = data.eventEnd
        Else
            mrowCalendar("EventStart") = u.ToUTCTime(data.eventStart, timeZoneIndex)
            mrowCalendar("EventEnd") = u.ToUTCTime(data.eventEnd, timeZoneIndex)
        End If

        mrowCalendar("Location") = data.location
        mrowCalendar("Subject") = data.subject
        mrowCalendar("UID") = data.UID
        mrowCalendar("ParentKey") = data.parentApplicationItemKey

        ' With no originalStart, OriginalStart and DateCreated stay null. DTSTAMP then formats the
        ' 1/1/1900 fallback, which FormatICSDate turns into an empty value.
        If Not data.originalStart = "" Then
            mrowCalendar("OriginalStart") = data.originalStart
            mrowCalendar("DateCreated") = data.originalStart
        End If

        mrowCalendar("AllDayEvent") = u.OverrideNull(data.allDay, 0)
        mrowCalendar("Sequence") = data.sequence
        mrowCalendar("ShowTimeAs") = data.showTimeAs
        mrowCalendar("LastModified") = data.lastSync
        mrowCalendar("Recurring") = data.recurring
        mrowCalendar("RecurringEndType") = data.recurringEndType
        mrowCalendar("RecurringCount") = data.recurringCount
        ' Leaving RecurringEndDate null when blank makes the recurrence builders read it as "", so
        ' an end-by-date rule produces no UNTIL.
        If u.OverrideNull(data.recurringEndDate, "") <> "" Then mrowCalendar("RecurringEndDate") = data.recurringEndDate
        mrowCalendar("Freq") = data.freq
        mrowCalendar("Interval") = data.interval
        mrowCalendar("Su") = data.su
        mrowCalendar("Mo") = data.mo
        mrowCalendar("Tu") = data.tu
        mrowCalendar("We") = data.we
        mrowCalendar("Th") = data.th
        mrowCalendar("Fr") = data.fr
        mrowCalendar("Sa") = data.sa
        mrowCalendar("ByMonthDay") = data.byMonthDay
        mrowCalendar("BySetPos") = data.bySetPos
        mrowCalendar("ByMonth") = data.byMonth
        mrowCalendar("Deleted") = data.deleted
        mrowCalendar("ReminderTime") = data.reminderTime
        mrowCalendar("Description") = data.description

        ' Read back from the row so that the negative-key activity branch in GetAttendees is taken
        ' only when applicationItemKey itself is not positive.
        mlCalendarKey = u.OverrideNull(mrowCalendar("CalendarKey"), 0)

        ' The row's Recurring value, through u.DBBool, selects ver10. Recurring events from this
        ' path therefore get the rewritten DTSTART and DTEND and a BuildRecurringV10 rule, while
        ' single events use the standard date lines.
        If BuildData(True, True, timeZoneIndex, u.DBBool(mrowCalendar("Recurring")), 1) Then
            Return msICS
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Turns an activity row into a one-off event. A missing StartTime or EndTime falls back to
    ''' ActivityDate, and a missing StartTime also marks the event all-day.
    ''' </summary>
    Public Function BuildActivityICS(ByVal row As DataRow, Optional beginTag As Boolean = True, Optional endTag As Boolean = True) As String

        ' -1 is passed on to ToUTCTime and BuildData. BuildData then replaces it with the row's
        ' TimeZoneIndex or its own fallback.
        Dim TimeZoneIndex As Integer = u.OverrideNull(row("TimeZoneIndex"), -1)

        mrowCalendar = d.ExecuteDataRow(CommandType.Text, "SELECT c.* FROM (SELECT CalendarKey = -1) a LEFT JOIN tCalendar c (NOLOCK) ON a.CalendarKey = c.CalendarKey")
        mrowCalendar("CalendarKey") = u.OverrideNull(row("ActivityKey"), 0)
        mrowCalendar("EventStart") = u.ToUTCTime(u.OverrideNull(row("StartTime"), row("ActivityDate")), TimeZoneIndex)
        mrowCalendar("EventEnd") = u.ToUTCTime(u.OverrideNull(row("EndTime"), row("ActivityDate")), TimeZoneIndex)

        If IsDBNull(row("StartTime")) Then mrowCalendar("AllDayEvent") = 1

        mrowCalendar("Location") = ""
        mrowCalendar("Subject") = u.OverrideNull(row("Subject"))
        mrowCalendar("Description") = u.OverrideNull(row("Notes"))
        mrowCalendar("UID") = u.OverrideNull(row("UID"))
        mrowCalendar("ParentKey") = 0
        mrowCalendar("OriginalStart") = row("ActivityDate")
        mrowCalendar("Sequence") = u.OverrideNull(row("Sequence"), 0)
        mrowCalendar("DateCreated") = row("DateAdded")
        mrowCalendar("ShowTimeAs") = 3
        mrowCalendar("LastModified") = row("DateUpdated")
        mrowCalendar("Recurring") = 0
        mrowCalendar("ReminderTime") = u.OverrideNull(row("ReminderMinutes"), 0)

        ' Negating the key routes GetAttendees to sptActivityEmailGetList. For example,
        ' ActivityKey 42 is stored as -42 and queried again as 42.
        mlCalendarKey = u.OverrideNull(row("ActivityKey"), 0) * -1
        msEntity = "Organizer"
        ' With msEntity "Organizer", the assigned user becomes the ORGANIZER without a calendar
        ' organizer lookup.
        mlEntityKey = u.OverrideNull(row("AssignedUserKey"), 0)

        If BuildData(beginTag, endTag, TimeZoneIndex) Then
            Return msICS
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Builds an all-day event on a form's DueDate with a fixed zone index. A fresh Guid is used as
    ''' UID on every call, so repeated builds of the same form carry different UIDs.
    ''' </summary>
    Public Function BuildFormICS(ByVal row As DataRow, Optional beginTag As Boolean = True, Optional endTag As Boolean = True) As String

        Dim TimeZoneIndex As Integer = 35

        ' The extra null TimeZoneIndex column lets BuildData's allDayZone check find the column
        ' and fall back to the index passed in.
        mrowCalendar = d.ExecuteDataRow(CommandType.Text, "SELECT c.*, TimeZoneIndex = NULL FROM (SELECT CalendarKey = -1) a LEFT JOIN tCalendar c (NOLOCK) ON a.CalendarKey = c.CalendarKey")
        mrowCalendar("CalendarKey") = u.OverrideNull(row("FormKey"), 0)
        mrowCalendar("EventStart") = u.ToUTCTime(u.OverrideNull(row("DueDate")), TimeZoneIndex)
        mrowCalendar("EventEnd") = u.ToUTCTime(u.OverrideNull(row("DueDate")), TimeZoneIndex)
        mrowCalendar("AllDayEvent") = 1
        mrowCalendar("Location") = ""
        mrowCalendar("Subject") = u.OverrideNull(row("Subject"))
        mrowCalendar("UID") = Guid.NewGuid().ToString
        mrowCalendar("ParentKey") = 0
        mrowCalendar("OriginalStart") = row("DueDate")
        mrowCalendar("Sequence") = 0
        mrowCalendar("DateCreated") = row("DueDate")
        mrowCalendar("ShowTimeAs") = 3
        mrowCalendar("LastModified") = row("DueDate")
        mrowCalendar("Recurring") = 0
        mrowCalendar("ReminderTime") = 0

        mlCalendarKey = u.OverrideNull(mrowCalendar("CalendarKey"), 0)
        msEntity = "Organizer"
        ' User key 0 is what GetOrganizer passes to sptUserGet for this event.
        mlEntityKey = 0

        If BuildData(beginTag, endTag, TimeZoneIndex) Then
            Return msICS
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Same construction as BuildFormICS, using the task's EventStart and EventEnd. The subject is
    ''' passed through FoldString before BuildData writes it.
    ''' </summary>
    Public Function BuildTaskICS(ByVal row As DataRow, Optional beginTag As Boolean = True, Optional endTag As Boolean = True) As String

        Dim TimeZoneIndex As Integer = 35

        mrowCalendar = d.ExecuteDataRow(CommandType.Text, "SELECT c.*, TimeZoneIndex = NULL FROM (SELECT CalendarKey = -1) a LEFT JOIN tCalendar c (NOLOCK) ON a.CalendarKey = c.CalendarKey")
        mrowCalendar("CalendarKey") = u.OverrideNull(row("TaskKey"), 0)
        mrowCalendar("EventStart") = u.ToUTCTime(u.OverrideNull(row("EventStart")), TimeZoneIndex)
        mrowCalendar("EventEnd") = u.ToUTCTime(u.OverrideNull(row("EventEnd")), TimeZoneIndex)
        mrowCalendar("AllDayEvent") = 1
        mrowCalendar("Location") = ""
        mrowCalendar("Subject") = FoldString(u.OverrideNull(row("TaskName")))
        mrowCalendar("UID") = Guid.NewGuid().ToString
        mrowCalendar("ParentKey") = 0
        mrowCalendar("OriginalStart") = row("EventStart")
        mrowCalendar("Sequence") = 0
        mrowCalendar("DateCreated") = row("EventStart")
        mrowCalendar("ShowTimeAs") = 3
        mrowCalendar("LastModified") = row("EventStart")
        mrowCalendar("Recurring") = 0
        mrowCalendar("ReminderTime") = 0

        mlCalendarKey = u.OverrideNull(mrowCalendar("CalendarKey"), 0)
        msEntity = "Organizer"
        mlEntityKey = 0

        If BuildData(beginTag, endTag, TimeZoneIndex) Then
            Return msICS
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Folds text by inserting CRLF plus a space. The first segment holds 72 characters and each
    ''' later one 73, because the character that triggers a break is appended after lCount resets to
    ''' 0. A 200-character input splits 72, 73 and 55. Double quotes, colons and semicolons are
    ''' stripped only after folding, so folded lines can come out shorter.
    ''' </summary>
    Private Function FoldString(ByVal sInput) As String

        Dim lPos As Long
        Dim lCount As Long = 0
        Dim sOutput As String

        ' The input is passed through u.OverrideBlank and u.Replace with CRLF and "/n" before
        ' folding. The loop then counts the characters of that result.
        sInput = u.Replace(u.OverrideBlank(sInput), vbCrLf, "/n")

        For lPos = 0 To sInput.Length - 1
            lCount += 1
            If lCount = 73 Then
                sOutput = sOutput & vbCrLf & " "
                lCount = 0
            End If
            sOutput = sOutput & sInput.Chars(lPos)
        Next

        ' Removing these characters keeps the subject from breaking SUMMARY's property syntax,
        ' since BuildData writes it without escaping.
        sOutput = Replace(sOutput, Chr(34), "")
        sOutput = Replace(sOutput, ":", "")
        sOutput = Replace(sOutput, ";", "")
        Return sOutput

    End Function

    ''' <summary>
    ''' Replaces mrowCalendar with the stored procedure's row. The return value, d.Populated, is
    ''' what BuildICS uses to stop before building.
    ''' </summary>
    Private Function LoadCalendarData() As Boolean
        d.RemoveParameters()
        d.AddParameter("@CalendarKey", mlCalendarKey)
        mrowCalendar = d.ExecuteDataRow("sptCalendarGet")
        Return d.Populated
    End Function

    ''' <summary>
    ''' Writes one VEVENT from mrowCalendar, with optional header, VTIMEZONE and footer. Any
    ''' exception returns False and drops what this call appended to msICS.
    ''' </summary>
    Private Function BuildData(ByVal beginTag As Boolean, ByVal endTag As Boolean, ByVal timeZoneIndex As Integer, Optional ByVal ver10 As Boolean = False, Optional clientID As Integer = 0, Optional CMFolderKey As Long = -1, Optional RequestSource As String = "") As Boolean
        ' The buffer length at entry lets the Catch drop exactly what this call appended,
        ' including any header and VTIMEZONE lines, while keeping output from earlier chained
        ' calls.
        Dim icsLength As Integer = msICS.Length
        Try

            Dim yearOffset As Boolean = False
            Dim monthOffset As Boolean = False

            ' -1 means the caller gave no zone, so the row's TimeZoneIndex is used, with 35 as the
            ' OverrideNull fallback.
            If timeZoneIndex = -1 Then
                timeZoneIndex = u.OverrideNull(mrowCalendar("TimeZoneIndex"), 35)
            End If

            'write VCALENDAR header, VTIMEZONE module, and VEVENT start tag
            Dim tzID As String

            ' Only the first event of a chained calendar writes the VTIMEZONE. Later events just
            ' look up the TZID, and a zone that cannot be found raises here and makes this call
            ' return False.
            If beginTag Then
                AddLine(VCALENDAR_HEADER)
                tzID = addICSTimeZone(timeZoneIndex)
            Else
                tzID = getTZID(timeZoneIndex)
            End If

            AddLine("BEGIN:VEVENT")

            ' Passed ByRef to the DTSTART call, which stores the start as written: the raw value
            ' on the GMT path, the local time otherwise. Only the clientID 1 AALARM line reads it.
            Dim aalarm As Date

            ' An all-day event keeps the date it has in its own zone (the row's TimeZoneIndex, the
            ' organizer's), whoever reads it; a row without one uses the zone the lines are written in.
            Dim allDayZone As Integer = If(mrowCalendar.Table.Columns.Contains("TimeZoneIndex"), u.OverrideNull(mrowCalendar("TimeZoneIndex"), timeZoneIndex), timeZoneIndex)

            If u.OverrideNull(mrowCalendar("AllDayEvent"), 0) = 1 Then
                If ver10 Then
                    ' For ver10, a start day after ByMonthDay, or a ByMonth later than the start
                    ' month, moves DTSTART onto the rule's own month and day. Example: MONTHLY,
                    ' start on day 20, ByMonthDay 5, ByMonth 0. The date is rebuilt as day 5 of
                    ' the start month, then moved one month on (monthOffset), so it lands on day 5
                    ' of the next month at the original time. A rule by weekday (ByMonthDay 0)
                    ' keeps its start.
                    If Day(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) > u.OverrideNull(mrowCalendar("ByMonthDay"), 0) Or u.OverrideNull(mrowCalendar("ByMonth"), 0) > Month(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) Then
                        ' Example: start on 20 March, ByMonth 3, ByMonthDay 5, Interval 0. Day 5
                        ' of March has already passed, so the year moves on by one and yearOffset
                        ' tells the DTEND code to do the same.
                        Dim recurNxtYear As Integer
                        If (mrowCalendar("Interval") = 0 And Day(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) > u.OverrideNull(mrowCalendar("ByMonthDay"), 0)) And Month(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) = u.OverrideNull(mrowCalendar("ByMonth"), 0) Then
                            recurNxtYear = Year(mrowCalendar("EventStart")) + 1
                            yearOffset = True
                        Else
                            If mrowCalendar("Freq").ToString.ToUpper = "YEARLY" Then
                                recurNxtYear = Year(mrowCalendar("EventStart")) + mrowCalendar("Interval")
                            Else
                                recurNxtYear = Year(mrowCalendar("EventStart"))
                            End If
                        End If

                        Dim recurNxtMonth As Integer

                        If mrowCalendar("ByMonth") = 0 Then
                            recurNxtMonth = Month(mrowCalendar("EventStart"))
                        Else
                            recurNxtMonth = mrowCalendar("ByMonth")
                        End If

                        Dim recurNxtDay As Integer

                        If mrowCalendar("ByMonthDay") = 0 Then
                            recurNxtDay = Day(mrowCalendar("EventStart"))
                        Else
                            recurNxtDay = mrowCalendar("ByMonthDay")
                        End If

                        ' The DateTime constructor raises for a day that the target month lacks,
                        ' such as ByMonthDay 31 in a 30-day month. The Catch then returns False.
                        Dim startDate As New DateTime(recurNxtYear, recurNxtMonth, recurNxtDay, Hour(mrowCalendar("EventStart")), Minute(mrowCalendar("EventStart")), Second(mrowCalendar("EventStart")))

                        If mrowCalendar("ByMonthDay") > 0 And Day(mrowCalendar("EventStart")) > mrowCalendar("ByMonthDay") And mrowCalendar("Freq").ToString.ToUpper = "MONTHLY" Then
                            startDate = startDate.AddMonths(1)
                            monthOffset = True
                        End If

                        ' includeTime False writes the date only, converted in allDayZone when not
                        ' on the GMT path.
                        addDateLine("DTSTART", tzID, allDayZone, startDate, False, aalarm)
                    Else
                        addDateLine("DTSTART", tzID, allDayZone, (u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))), False, aalarm)
                    End If
                Else
                    ' useValueDate only takes effect on the GMT or alwaysGMT path, giving
                    ' VALUE=DATE. Otherwise the line keeps TZID and carries only the date.
                    addDateLine("DTSTART", tzID, allDayZone, (u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))), False, aalarm, , True)
                End If
            Else
                ' Timed ver10 events repeat the all-day start rewrite, but they convert with the
                ' output zone and keep the time.
                If ver10 Then
                    If Day(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) > u.OverrideNull(mrowCalendar("ByMonthDay"), 0) Or u.OverrideNull(mrowCalendar("ByMonth"), 0) > Month(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) Then
                        Dim recurNxtYear As Integer
                        If (mrowCalendar("Interval") = 0 And Day(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) > u.OverrideNull(mrowCalendar("ByMonthDay"), 0)) And Month(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) = u.OverrideNull(mrowCalendar("ByMonth"), 0) Then
                            recurNxtYear = Year(mrowCalendar("EventStart")) + 1
                            yearOffset = True
                        Else
                            If mrowCalendar("Freq") = "YEARLY" Then
                                recurNxtYear = Year(mrowCalendar("EventStart")) + mrowCalendar("Interval")
                            Else
                                recurNxtYear = Year(mrowCalendar("EventStart"))
                            End If
                        End If

                        Dim recurNxtMonth As Integer

                        If mrowCalendar("ByMonth") = 0 Then
                            recurNxtMonth = Month(mrowCalendar("EventStart"))
                        Else
                            recurNxtMonth = mrowCalendar("ByMonth")
                        End If

                        Dim recurNxtDay As Integer

                        If mrowCalendar("ByMonthDay") = 0 Then
                            recurNxtDay = Day(mrowCalendar("EventStart"))
                        Else
                            recurNxtDay = mrowCalendar("ByMonthDay")
                        End If

                        Dim startDate As New DateTime(recurNxtYear, recurNxtMonth, recurNxtDay, Hour(mrowCalendar("EventStart")), Minute(mrowCalendar("EventStart")), Second(mrowCalendar("EventStart")))
                        If mrowCalendar("ByMonthDay") > 0 And Day(mrowCalendar("EventStart")) > mrowCalendar("ByMonthDay") And mrowCalendar("Freq").ToString.ToUpper = "MONTHLY" Then
                            startDate = startDate.AddMonths(1)
                            monthOffset = True
                        End If
                        addDateLine("DTSTART", tzID, timeZoneIndex, startDate, True, aalarm)
                    Else
                        addDateLine("DTSTART", tzID, timeZoneIndex, u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900")), True, aalarm)
                    End If
                Else
                    ' Non-recurring or non-ver10 timed starts are written as stored and converted
                    ' to local time unless the GMT path applies.
                    addDateLine("DTSTART", tzID, timeZoneIndex, u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900")), True, aalarm)
                End If
            End If

            'process end date
            If u.OverrideNull(mrowCalendar("AllDayEvent"), 0) = 1 Then

                If ver10 Then
                    If Day(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) > u.OverrideNull(mrowCalendar("ByMonthDay"), 0) Or u.OverrideNull(mrowCalendar("ByMonth"), 0) > Month(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) Then

                        ' The end is rebuilt the same way and the original length is added back.
                        ' DateDiff counts calendar boundaries, so an event from day 30 of a 31-day
                        ' month to day 2 of the next adds both monthDiff 1 and dayDiff 3. endYear
                        ' moves by the years the start moved: one when yearOffset was set, else
                        ' YEARLY's Interval. monthOffset adds the same extra month the start got.
                        Dim monthDiff As Long = DateDiff(DateInterval.Month, mrowCalendar("EventStart"), mrowCalendar("EventEnd"))
                        Dim dayDiff As Long = DateDiff(DateInterval.Day, mrowCalendar("EventStart"), mrowCalendar("EventEnd"))

                        Dim endYear As Integer = 0

                        If yearOffset Then
                            endYear = Year(mrowCalendar("EventEnd")) + 1
                        Else
                            endYear = Year(mrowCalendar("EventEnd")) + If(mrowCalendar("Freq").ToString.ToUpper = "YEARLY", mrowCalendar("Interval"), 0)
                        End If

                        Dim endMonth As Integer

                        If mrowCalendar("ByMonth") = 0 Then
                            endMonth = Month(mrowCalendar("EventEnd"))
                        Else
                            endMonth = mrowCalendar("ByMonth")
                        End If

                        Dim endDay As Integer

                        If mrowCalendar("ByMonthDay") = 0 Then
                            endDay = Day(mrowCalendar("EventEnd"))
                        Else
                            endDay = mrowCalendar("ByMonthDay")
                        End If

                        ' The rebuilt end starts from the rule's month and day at the original end
                        ' time, then gets back the original span. For example, start 20 Jan and
                        ' end 21 Jan with MONTHLY ByMonthDay 5 become 5 Feb and 6 Feb.
                        Dim endDate As Date = New DateTime(endYear, endMonth, endDay, Hour(mrowCalendar("EventEnd")), Minute(mrowCalendar("EventEnd")), Second(mrowCalendar("EventEnd")))
                        endDate = endDate.AddDays(dayDiff)
                        endDate = endDate.AddMonths(monthDiff)
                        If monthOffset Then
                            endDate = endDate.AddMonths(1)
                        End If
                        addDateLine("DTEND", tzID, allDayZone, endDate, False)
                    Else
                        addDateLine("DTEND", tzID, allDayZone, u.OverrideNull(mrowCalendar("EventEnd"), CDate("1/1/1900")), False)
                    End If
                Else
                    ' Off the GMT path one day is added, so an all-day event stored as starting
                    ' and ending on the 14th gets DTEND on the 15th. On the GMT path the stored
                    ' end is written unchanged. IIf evaluates both branches, but both are plain
                    ' date values.
                    addDateLine("DTEND", tzID, allDayZone, IIf(tzID = "GMT", u.OverrideNull(mrowCalendar("EventEnd"), CDate("1/1/1900")), u.OverrideNull(mrowCalendar("EventEnd"), CDate("1/1/1900")).AddDays(1)), False, , , True)
                End If
            Else
                If ver10 Then
                    If Day(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) > u.OverrideNull(mrowCalendar("ByMonthDay"), 0) Or u.OverrideNull(mrowCalendar("ByMonth"), 0) > Month(u.OverrideNull(mrowCalendar("EventStart"), CDate("1/1/1900"))) Then

                        Dim monthDiff As Long = DateDiff(DateInterval.Month, mrowCalendar("EventStart"), mrowCalendar("EventEnd"))
                        Dim dayDiff As Long = DateDiff(DateInterval.Day, mrowCalendar("EventStart"), mrowCalendar("EventEnd"))

                        Dim endYear As Integer = 0

                        If yearOffset Then
                            endYear = Year(mrowCalendar("EventEnd")) + 1
                        Else
                            endYear = Year(mrowCalendar("EventEnd")) + If(mrowCalendar("Freq").ToString.ToUpper = "YEARLY", mrowCalendar("Interval"), 0)
                        End If

                        Dim endMonth As Integer

                        If mrowCalendar("ByMonth") = 0 Then
                            endMonth = Month(mrowCalendar("EventEnd"))
                        Else
                            endMonth = mrowCalendar("ByMonth")
                        End If

                        Dim endDay As Integer

                        If mrowCalendar("ByMonthDay") = 0 Then
                            endDay = Day(mrowCalendar("EventEnd"))
                        Else
                            endDay = mrowCalendar("ByMonthDay")
                        End If

                        ' Example: 20 Jan 10:00 to 20 Jan 11:00, MONTHLY, ByMonthDay 5. monthDiff
                        ' and dayDiff are 0, so the end becomes 5 Jan 11:00 and then 5 Feb 11:00
                        ' after monthOffset, matching the rewritten start of 5 Feb 10:00.
                        Dim endDate As Date = New DateTime(endYear, endMonth, endDay, Hour(mrowCalendar("EventEnd")), Minute(mrowCalendar("EventEnd")), Second(mrowCalendar("EventEnd")))
                        endDate = endDate.AddDays(dayDiff)
                        endDate = endDate.AddMonths(monthDiff)
                        If monthOffset Then
                            endDate = endDate.AddMonths(1)
                        End If
                        addDateLine("DTEND", tzID, timeZoneIndex, endDate, True)
                    Else
                        addDateLine("DTEND", tzID, timeZoneIndex, u.OverrideNull(mrowCalendar("EventEnd"), CDate("1/1/1900")), True)
                    End If
                Else
                    addDateLine("DTEND", tzID, timeZoneIndex, u.OverrideNull(mrowCalendar("EventEnd"), CDate("1/1/1900")), True)
                End If
            End If

            ' Only clientID 1 gets the ALLDAY line, carrying the raw AllDayEvent value.
            Select Case clientID
                Case appID.funambol
                    AddLine("X-FUNAMBOL-ALLDAY:" & u.OverrideNull(mrowCalendar("AllDayEvent")))
            End Select

            ' LOCATION and SUMMARY are written as stored, with no escaping or folding here. Task
            ' subjects were already passed through FoldString.
            AddLine("LOCATION:" & u.OverrideNull(mrowCalendar("Location")))
            AddLine("SUMMARY:" & u.OverrideNull(mrowCalendar("Subject")))

            ' For the two listed request sources, each LF becomes the literal two characters \r
            ' and CR is dropped, so "a" CRLF "b" becomes a\rb. Other sources only turn CRLF pairs
            ' into a space.
            If RequestSource.Length > 0 And (RequestSource.Contains("Mac_OS") Or RequestSource.Contains("iOS")) Then
                Dim noteString As String = u.OverrideNull(mrowCalendar("Description"))
                noteString = noteString.Replace(vbLf, "\r")
                noteString = noteString.Replace(vbCr, "")
                AddLine("DESCRIPTION:" & noteString)
            Else
                AddLine("DESCRIPTION:" & u.OverrideNull(mrowCalendar("Description")).Replace(vbCrLf, " "))
            End If
            ' GetOrganizer returns Nothing when sptUserGet leaves d.Populated False, which writes
            ' a bare ORGANIZER; line.
            AddLine("ORGANIZER;" & GetOrganizer())

            ' Attendee lines are appended directly to msICS by GetAttendees, right after
            ' ORGANIZER.
            GetAttendees()

            Dim uid As String = u.OverrideNull(mrowCalendar("UID"))
            ' A row without a UID gets a new Guid, so the same event built twice carries different
            ' UIDs.
            If uid.Length = 0 Then uid = Guid.NewGuid.ToString

            If appendKeyToUID Then
                uid = uid & "_" & u.OverrideNull(mrowCalendar("CalendarKey"), 0)
            End If

            AddLine("UID:" & uid)

            ' Only child rows, those with ParentKey above 0, identify the occurrence they replace.
            ' parentOriginalEventStart supplies the originalDate used for the offset correction in
            ' addDateLine.
            If includeRecurrenceID And u.OverrideNull(mrowCalendar("ParentKey"), 0) > 0 Then
                addDateLine("RECURRENCE-ID", tzID, timeZoneIndex, mrowCalendar("OriginalStart"), True, , parentOriginalEventStart)
            End If


            AddLine("SEQUENCE:" & u.OverrideNull(mrowCalendar("Sequence"), 0))
            ' DTSTAMP uses DateCreated rather than the build time, so output for an unchanged row
            ' is repeatable. A null DateCreated gives an empty value.
            AddLine("DTSTAMP:" & FormatICSDate(u.OverrideNull(mrowCalendar("DateCreated"), CDate("1/1/1900")), True))

            ' ShowTimeAs 1 or 2 maps to TRANSPARENT. Every other value, including null through the
            ' 0 fallback, maps to OPAQUE.
            If u.OverrideNull(mrowCalendar("ShowTimeAs"), 0) = 1 Or u.OverrideNull(mrowCalendar("ShowTimeAs"), 0) = 2 Then
                AddLine("TRANSP:TRANSPARENT")
            Else
                AddLine("TRANSP:OPAQUE")
            End If

            AddLine("LAST-MODIFIED:" & FormatICSDate(mrowCalendar("LastModified"), True))

            ' The RRULE and exception dates are written only when Recurring is exactly 1.
            If u.OverrideNull(mrowCalendar("Recurring"), 0) = 1 Then
                If ver10 Then
                    BuildRecurringV10()


                    ' On the ver10 path every child row counts as an exception, whether or not it
                    ' is deleted. The key is joined into the SQL text as a number from the row.
                    Dim Exceptions As DataView = d.ExecuteDataView(CommandType.Text, "SELECT OriginalStart FROM tCalendar (NOLOCK) WHERE ParentKey = " & u.OverrideNull(mrowCalendar("CalendarKey"), 0))

                    If d.Populated Then

                        Dim exDates As String = ""
                        ' All exceptions go on one EXDATE line separated by semicolons, as stored
                        ' values with no zone conversion. Example: two children give
                        ' EXDATE:20240105T100000;20240112T100000, or dates only for an all-day
                        ' event.
                        For Each rowEX As DataRowView In Exceptions

                            If exDates.Length > 0 Then exDates &= ";"
                            If mrowCalendar("AllDayEvent") = 1 Then
                                exDates &= FormatICSDate(rowEX("OriginalStart"), False)
                            Else
                                exDates &= FormatICSDate(rowEX("OriginalStart"), True)
                            End If
                        Next

                        AddLine("EXDATE:" & exDates)
                    End If
                Else
                    BuildRecurring()

                    Dim sqlStatement As String
                    ' Without a folder, only deleted children are excluded. With a CMFolderKey,
                    ' children whose attendee status for that folder is 3 (written as DECLINED by
                    ' GetAttendees) are also excluded, and rows with no OriginalStart are skipped.
                    If CMFolderKey = -1 Then
                        sqlStatement = "SELECT OriginalStart FROM tCalendar (NOLOCK) WHERE ParentKey = " & u.OverrideNull(mrowCalendar("CalendarKey"), 0) & " AND Deleted = 1"
                    Else
                        sqlStatement = "SELECT c.OriginalStart FROM tCalendar c (nolock) LEFT JOIN tCalendarAttendee ca (nolock) ON c.CalendarKey = ca.CalendarKey AND ca.CMFolderKey = " & CMFolderKey.ToString & " WHERE c.ParentKey = " & u.OverrideNull(mrowCalendar("CalendarKey"), 0) & " AND (c.Deleted = 1 OR ca.Status = 3) AND c.OriginalStart IS NOT NULL"
                    End If

                    Dim Exceptions As DataView = d.ExecuteDataView(CommandType.Text, sqlStatement)

                    If d.Populated Then

                        For Each rowEX As DataRowView In Exceptions
                            If tzID = "GMT" Or alwaysGMT Then
                                ' Each exception gets its own EXDATE line through the string
                                ' overload of addDateLine, which adds the TZID prefix. The local
                                ' conversion is done here because that overload converts nothing.
                                addDateLine("EXDATE", tzID, timeZoneIndex, FormatICSDate(rowEX("OriginalStart"), True), False)
                            Else
                                addDateLine("EXDATE", tzID, timeZoneIndex, FormatICSDate(u.ToLocalTime(rowEX("OriginalStart"), timeZoneIndex), True), False)
                            End If
                        Next
                    End If
                End If
            End If

            If u.OverrideNull(mrowCalendar("ReminderTime"), 0) > 0 Then
                If clientID = appID.funambol Then
                    ' Example: a local start of 10:00 with ReminderTime 15 gives AALARM at 09:45
                    ' of the same day, followed by ";;;".
                    AddLine("AALARM:" & FormatICSDate(aalarm.AddMinutes(-1 * mrowCalendar("ReminderTime")), True) & ";;;")
                Else
                    AddLine("BEGIN:VALARM")
                    ' Other clients get a relative trigger, such as TRIGGER:-PT15M for
                    ' ReminderTime 15, so no absolute time is needed.
                    AddLine("TRIGGER:-PT" & u.OverrideNull(mrowCalendar("ReminderTime"), 0) & "M")
                    AddLine("ACTION:DISPLAY")
                    AddLine("DESCRIPTION:" & u.OverrideNull(mrowCalendar("Subject")))
                    AddLine("END:VALARM")
                End If
            End If

            AddLine("END:VEVENT")

            If endTag Then AddLine(VCALENDAR_FOOTER)

            Return True

        Catch ex As Exception

            ' Restoring the entry length leaves msICS as earlier chained calls left it. The caller
            ' gets False, or "" from the string builders.
            msICS = msICS.Substring(0, icsLength)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Every property, including the multi-line header constant, passes through here, so every line
    ''' in msICS ends with CRLF.
    ''' </summary>
    Private Sub AddLine(ByVal Value As String)
        msICS &= Value & vbCrLf
    End Sub

    ''' <summary>
    ''' On the GMT or alwaysGMT path, value is written as given. Otherwise value is passed with
    ''' timeZoneIndex to u.ToLocalTime and written with the TZID prefix. aalarm receives the same
    ''' instant that was written.
    ''' </summary>
    Private Sub addDateLine(ByVal elementName As String, ByVal tzID As String, ByVal timeZoneIndex As Integer, ByVal value As Date, Optional ByVal includeTime As Boolean = True, Optional ByRef aalarm As DateTime = Nothing, Optional ByVal originalDate As DateTime = #1/1/1900#, Optional ByVal useValueDate As Boolean = False)

        If tzID = "GMT" Or alwaysGMT Then
            If useValueDate Then
                AddLine(elementName & ";VALUE=DATE:" & FormatICSDate(value, includeTime))
            Else
                AddLine(elementName & ";TZID=GMT:" & FormatICSDate(value, includeTime))
            End If

            ' IsDate on a Date variable is always True, so aalarm is always assigned. When a
            ' caller omits it, only the local default copy changes.
            If IsDate(aalarm) Then
                aalarm = value
            End If
        Else

            'for recurring events, calculate difference from recurring event date
            If originalDate <> #1/1/1900# Then
                ' The offsets at originalDate and at value are compared in minutes. If the first
                ' is 60 more than the second, value moves 60 minutes later before conversion, so a
                ' RECURRENCE-ID across a daylight change keeps the parent's local time.
                Dim ts1 As TimeSpan = u.getTimeZoneOffset(originalDate, timeZoneIndex)
                Dim ts2 As TimeSpan = u.getTimeZoneOffset(value, timeZoneIndex)

                Dim i1 As Integer = ts1.TotalMinutes
                Dim i2 As Integer = ts2.TotalMinutes

                If i1 <> i2 Then
                    value = DateAdd(DateInterval.Minute, (i1 - i2), value)
                End If

            End If

            AddLine(elementName & ";TZID=" & tzID & ":" & FormatICSDate(u.ToLocalTime(value, timeZoneIndex), includeTime))

            If IsDate(aalarm) Then
                aalarm = u.ToLocalTime(value, timeZoneIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes an already formatted date string and only adds the TZID prefix, GMT or the given one.
    ''' No time zone conversion happens here.
    ''' </summary>
    Private Sub addDateLine(ByVal elementName As String, ByVal tzID As String, ByVal timeZoneIndex As Integer, ByVal ICSDateValue As String, Optional ByVal includeTime As Boolean = True)


        If tzID = "GMT" Or alwaysGMT Then
            AddLine(elementName & ";TZID=GMT:" & ICSDateValue)
        Else
            AddLine(elementName & ";TZID=" & tzID & ":" & ICSDateValue)
        End If

    End Sub

    ''' <summary>
    ''' Reads the text of the zone node's tzid child. A Nothing node or a node without tzid raises,
    ''' which the callers' Try blocks handle.
    ''' </summary>
    Public Function getTZID(ByVal xmlTimeZone As XmlNode) As String
        Dim timeZoneElement As XmlNode = xmlTimeZone.SelectSingleNode("tzid")
        Return timeZoneElement.InnerText
    End Function

    Private Function getTZID(ByVal timeZoneIndex As Integer) As String
        Return getTZID(getTimeZone(timeZoneIndex))
    End Function

    ''' <summary>
    ''' Looks up the zone in the XmlDocument stored under "xmlTimeZones" in application state,
    ''' matching a timeZone element whose index child equals the number.
    ''' </summary>
    Public Function getTimeZone(ByVal timeZoneIndex As Integer) As XmlNode
        Try
            Dim doc As XmlDocument = CType(Web.HttpContext.Current.Application("xmlTimeZones"), XmlDocument)
            ' A missing document switches this instance to alwaysGMT for the rest of its life, so
            ' later date lines skip zone conversion.
            If doc Is Nothing Then
                alwaysGMT = True
                Return Nothing
            Else
                Return doc.DocumentElement.SelectSingleNode("timeZone[index = """ & timeZoneIndex & """]")
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one VTIMEZONE block and returns the TZID that DTSTART and DTEND must reference. The
    ''' Finally makes END:VTIMEZONE close the block on every path.
    ''' </summary>
    Private Function addICSTimeZone(ByVal timeZoneIndex As Integer) As String
        Dim tzID As String = "GMT"
        Try
            AddLine("BEGIN:VTIMEZONE")

            If alwaysGMT Then
                AddLine("TZID:GMT")
                AddLine("BEGIN:STANDARD")
                AddLine("DTSTART:20061029T020000")
                AddLine("RRULE:FREQ=YEARLY;INTERVAL=1;BYDAY=-1SU;BYMONTH=10")
                AddLine("TZOFFSETFROM:+0100")
                AddLine("TZOFFSETTO:+0000")
                AddLine("TZNAME:Standard Time")
                AddLine("END:STANDARD")
            Else
                ' If the zone is missing, getTZID raises before tzID is reassigned. The Catch then
                ' writes the GMT block and "GMT" is returned, which sends addDateLine down its GMT
                ' path.
                Dim timeZone As XmlNode = getTimeZone(timeZoneIndex)
                tzID = getTZID(timeZone)

                AddLine("TZID:" & tzID)
                AddLine("X-LIC-LOCATION:" & tzID)

                Dim standardList As XmlNodeList = timeZone.SelectNodes("standard")
                Dim daylightList As XmlNodeList = timeZone.SelectNodes("daylight")

                If Not (standardList Is Nothing) Then
                    If standardList.Count > 0 Then
                        ' Each standard or daylight node's InnerText is copied verbatim as the
                        ' body between its BEGIN and END lines, so the XML must already hold valid
                        ' iCalendar property lines.
                        For Each node As XmlNode In standardList
                            AddLine("BEGIN:STANDARD")
                            AddLine(node.InnerText)
                            AddLine("END:STANDARD")
                        Next
                    End If
                End If

                If Not (daylightList Is Nothing) Then
                    If daylightList.Count > 0 Then
                        For Each node As XmlNode In daylightList
                            AddLine("BEGIN:DAYLIGHT")
                            AddLine(node.InnerText)
                            AddLine("END:DAYLIGHT")
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            AddLine("TZID:GMT")
            AddLine("BEGIN:STANDARD")
            AddLine("DTSTART:20061029T020000")
            AddLine("RRULE:FREQ=YEARLY;INTERVAL=1;BYDAY=-1SU;BYMONTH=10")
            AddLine("TZOFFSETFROM:+0100")
            AddLine("TZOFFSETTO:+0000")
            AddLine("TZNAME:Standard Time")
            AddLine("END:STANDARD")
            AddLine("BEGIN:DAYLIGHT")
            AddLine("END:DAYLIGHT")
        Finally
            AddLine("END:VTIMEZONE")
        End Try

        Return tzID
    End Function

    ''' <summary>
    ''' Formats a date as yyyyMMdd, or yyyyMMddTHHmm00 when time is included, always zero-padding
    ''' and always writing 00 seconds. For example, 5 Mar 2024 9:07:45 becomes 20240305T090700. The
    ''' 1/1/1900 placeholder returns Nothing, which becomes an empty string in concatenation.
    ''' </summary>
    Private Function FormatICSDate(ByVal Value As Date, Optional ByVal IncludeTime As Boolean = True) As String
        If Value <> "1/1/1900" Then
            FormatICSDate = Year(Value)
            If Month(Value) < 10 Then
                FormatICSDate = FormatICSDate & "0" & Month(Value)
            Else
                FormatICSDate = FormatICSDate & Month(Value)
            End If
            If Value.Day < 10 Then
                FormatICSDate = FormatICSDate & "0" & Value.Day
            Else
                FormatICSDate = FormatICSDate & Value.Day
            End If
            If IncludeTime Then
                FormatICSDate = FormatICSDate & "T"
                If Hour(Value) < 10 Then
                    FormatICSDate = FormatICSDate & "0" & Hour(Value)
                Else
                    FormatICSDate = FormatICSDate & Hour(Value)
                End If
                If Minute(Value) < 10 Then
                    FormatICSDate = FormatICSDate & "0" & Minute(Value)
                Else
                    FormatICSDate = FormatICSDate & Minute(Value)
                End If
                FormatICSDate = FormatICSDate & "00"
            End If
        End If
    End Function

    ''' <summary>
    ''' Chooses the organizer user key: mlEntityKey when msEntity is "Organizer", otherwise
    ''' EntityKey from the first row of sptCalendarGetOrganizer, or 0 if that returns nothing. It
    ''' then formats CN=First Last:MAILTO:email from sptUserGet.
    ''' </summary>
    Private Function GetOrganizer() As String

        Dim mlOrganizerKey As Long
        If msEntity = "Organizer" Then
            mlOrganizerKey = mlEntityKey
        Else
            d.RemoveParameters()
            d.AddParameter("@CalendarKey", mlCalendarKey)
            Dim rowsetOrganizer As DataView = d.ExecuteDataView("sptCalendarGetOrganizer")
            If d.Populated Then
                mlOrganizerKey = u.OverrideNull(rowsetOrganizer(0)("EntityKey"), 0)
            End If
        End If

        d.RemoveParameters()
        d.AddParameter("@UserKey", mlOrganizerKey)
        Dim rowOrganizer As DataRow = d.ExecuteDataRow("sptUserGet")
        If d.Populated Then
            ' A null Email takes msSystemEmail as its fallback, so the MAILTO part is never empty
            ' when the user row exists.
            GetOrganizer = "CN=" & u.OverrideNull(rowOrganizer("FirstName")) & " " & u.OverrideNull(rowOrganizer("LastName") & ":MAILTO:" & u.OverrideNull(rowOrganizer("Email"), msSystemEmail))
        End If

    End Function

    ''' <summary>
    ''' Writes one ATTENDEE line per row. Calendar keys above 0 read calendar attendees with role
    ''' and status. Keys of 0 or less read the activity's email list, with every entry as a required
    ''' participant and no PARTSTAT.
    ''' </summary>
    Private Sub GetAttendees()
        If mlCalendarKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("@CalendarKey", mlCalendarKey)
            d.AddParameter("@Entity", "Attendee")
            Dim rowsetAttendee As DataView = d.ExecuteDataView("sptCalendarAttendeeGetList")

            If d.Populated Then
                For Each rowAttendee As DataRowView In rowsetAttendee
                    Dim sOptional As String
                    ' Only Optional = 1 gives OPT-PARTICIPANT. Null or any other value means
                    ' required.
                    If u.OverrideNull(rowAttendee("Optional"), 0) = 1 Then
                        sOptional = "OPT-PARTICIPANT"
                    Else
                        sOptional = "REQ-PARTICIPANT"
                    End If

                    Dim sStatus As String
                    ' Status 1, 2 and 3 map to TENTATIVE, ACCEPTED and DECLINED. Null, 0 or any
                    ' other value gives NEEDS-ACTION.
                    Select Case u.OverrideNull(rowAttendee("Status"), 0)
                        Case 1 : sStatus = "TENTATIVE"
                        Case 2 : sStatus = "ACCEPTED"
                        Case 3 : sStatus = "DECLINED"
                        Case Else : sStatus = "NEEDS-ACTION"
                    End Select
                    AddLine("ATTENDEE;CN=" & Chr(34) & u.OverrideNull(rowAttendee("AttendeeName2")) & Chr(34) & ";PARTSTAT=" & sStatus & ";ROLE=" & sOptional & ";RSVP=FALSE:MAILTO:" & u.OverrideNull(rowAttendee("AttendeeEmail"), msSystemEmail))
                Next rowAttendee
            End If
        Else
            d.RemoveParameters()
            d.AddParameter("@ActivityKey", mlCalendarKey * -1)
            Dim rowsetActivityEmails As DataView = d.ExecuteDataView("sptActivityEmailGetList")
            If d.Populated Then
                For Each rowActivityEmail As DataRowView In rowsetActivityEmails
                    Dim sOptional As String = "REQ-PARTICIPANT"
                    AddLine("ATTENDEE;CN=" & Chr(34) & u.OverrideNull(rowActivityEmail("UserName")) & Chr(34) & ";ROLE=" & sOptional & ";RSVP=FALSE:MAILTO:" & u.OverrideNull(rowActivityEmail("Email"), msSystemEmail))
                Next rowActivityEmail
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a standard RRULE line from Freq and the fields GetSettings fills. Each part is
    ''' appended as NAME=value; and the final semicolon is removed. For example, DAILY with Interval
    ''' 2 and no end gives RRULE:FREQ=DAILY;INTERVAL=2.
    ''' </summary>
    Private Sub BuildRecurring()

        msRecurString = "RRULE:"

        miPattern = u.OverrideNull(mrowCalendar("Pattern"), 0)
        msRangeEndType = u.OverrideNull(mrowCalendar("RecurringEndType"), "")

        mbRangeNoEnd = False : mbRangeEndOccurence = False : mbRangeEndByDate = False
        ' The RecurringEndType strings are matched exactly, including the spelling "Occurence".
        ' Any other value sets none of the three flags, so no COUNT or UNTIL is written.
        If msRangeEndType = "NoEndDate" Then
            mbRangeNoEnd = True
            msRecurRangeEndDate = ""
        ElseIf msRangeEndType = "Occurence" Then
            mbRangeEndOccurence = True
            msRecurRangeEndDate = ""
        ElseIf msRangeEndType = "Date" Then
            mbRangeEndByDate = True
        End If

        miRecurringCount = u.OverrideNull(mrowCalendar("RecurringCount"), 0)
        msRecurRangeEndDate = u.OverrideNull(mrowCalendar("RecurringEndDate"), "")

        GetSettings()

        Select Case u.OverrideNull(mrowCalendar("Freq"))

            Case "DAILY"
                AddRecurringAttribute("FREQ", "DAILY")

                ' mbDayPatternNumber is set by GetSettings when Interval is above 0. Otherwise the
                ' rule becomes every weekday through BYDAY instead of an interval.
                If mbDayPatternNumber Then
                    AddRecurringAttribute("INTERVAL", miDays.ToString)
                Else
                    AddRecurringAttribute("BYDAY", "MO,TU,WE,TH,FR")
                End If

            Case "WEEKLY"
                AddRecurringAttribute("FREQ", "WEEKLY")
                AddRecurringAttribute("INTERVAL", miWeeks)
                Dim lsDayList As String = " "
                ' Sunday assigns rather than appends, replacing the leading blank. For example, Su
                ' and We give "SU,WE," and then "SU,WE" after trimming.
                If mbSunday Then lsDayList = "SU,"
                If mbMonday Then lsDayList &= "MO,"
                If mbTuesday Then lsDayList &= "TU,"
                If mbWednesday Then lsDayList &= "WE,"
                If mbThursday Then lsDayList &= "TH,"
                If mbFriday Then lsDayList &= "FR,"
                If mbSaturday Then lsDayList &= "SA,"
                ' Dropping the last character removes the trailing comma, and Trim the blank the
                ' list starts with. With no day flags set BYDAY is written empty.
                AddRecurringAttribute("BYDAY", lsDayList.Substring(0, lsDayList.Length - 1).Trim)

            Case "MONTHLY"
                If mbMonthDayPattern Then
                    AddRecurringAttribute("FREQ", "MONTHLY")
                    AddRecurringAttribute("BYMONTHDAY", miDays.ToString)
                    AddRecurringAttribute("INTERVAL", miMonths.ToString)
                Else
                    AddRecurringAttribute("FREQ", "MONTHLY")

                    Dim posRange As Integer

                    ' 5 stands for the last occurrence, which RRULE writes as -1. For example,
                    ' BySetPos -1 with only Monday set gives BYDAY=-1MO.
                    If miWeekRange = 5 Then
                        posRange = -1
                    Else
                        posRange = miWeekRange
                    End If

                    Select Case miDayRange
                        Case 1 'DAY
                            AddRecurringAttribute("BYMONTHDAY", posRange.ToString)
                        Case 2 'WEEKDAY
                            ' A weekday or weekend set is written as the day list plus BYSETPOS.
                            ' For example, position 2 over weekdays gives
                            ' BYDAY=MO,TU,WE,TH,FR;BYSETPOS=2.
                            AddRecurringAttribute("BYDAY", "MO,TU,WE,TH,FR")
                            AddRecurringAttribute("BYSETPOS", posRange.ToString)
                        Case 3 'WEEKEND DAY
                            AddRecurringAttribute("BYDAY", "SU,SA")
                            AddRecurringAttribute("BYSETPOS", posRange.ToString)
                        Case 4 'SU
                            AddRecurringAttribute("BYDAY", posRange.ToString & "SU")
                        Case 5 'MO
                            AddRecurringAttribute("BYDAY", posRange.ToString & "MO")
                        Case 6 'TU
                            AddRecurringAttribute("BYDAY", posRange.ToString & "TU")
                        Case 7 'WE
                            AddRecurringAttribute("BYDAY", posRange.ToString & "WE")
                        Case 8 'TH
                            AddRecurringAttribute("BYDAY", posRange.ToString & "TH")
                        Case 9 'FR
                            AddRecurringAttribute("BYDAY", posRange.ToString & "FR")
                        Case 10 'SA
                            AddRecurringAttribute("BYDAY", posRange.ToString & "SA")
                    End Select

                    AddRecurringAttribute("INTERVAL", miMonths)
                End If

            Case "YEARLY"
                AddRecurringAttribute("FREQ", "YEARLY")
                ' A yearly date rule writes BYMONTH and BYMONTHDAY. A yearly position rule uses
                ' the same BYDAY and BYSETPOS mapping as MONTHLY, plus BYMONTH.
                If mbYearDatePattern Then
                    AddRecurringAttribute("BYMONTH", miMonthRange)
                    AddRecurringAttribute("BYMONTHDAY", miDay)
                Else
                    Dim posRange As Integer

                    If miWeekRange = 5 Then
                        posRange = -1
                    Else
                        posRange = miWeekRange
                    End If

                    Select Case miDayRange
                        Case 1 'DAY
                            AddRecurringAttribute("BYMONTHDAY", posRange.ToString)
                        Case 2 'WEEKDAY
                            AddRecurringAttribute("BYDAY", "MO,TU,WE,TH,FR")
                            AddRecurringAttribute("BYSETPOS", posRange.ToString)
                        Case 3 'WEEKEND DAY
                            AddRecurringAttribute("BYDAY", "SU,SA")
                            AddRecurringAttribute("BYSETPOS", posRange.ToString)
                        Case 4 'SU
                            AddRecurringAttribute("BYDAY", posRange.ToString & "SU")
                        Case 5 'MO
                            AddRecurringAttribute("BYDAY", posRange.ToString & "MO")
                        Case 6 'TU
                            AddRecurringAttribute("BYDAY", posRange.ToString & "TU")
                        Case 7 'WE
                            AddRecurringAttribute("BYDAY", posRange.ToString & "WE")
                        Case 8 'TH
                            AddRecurringAttribute("BYDAY", posRange.ToString & "TH")
                        Case 9 'FR
                            AddRecurringAttribute("BYDAY", posRange.ToString & "FR")
                        Case 10 'SA
                            AddRecurringAttribute("BYDAY", posRange.ToString & "SA")
                    End Select

                    AddRecurringAttribute("BYMONTH", miMonthRange)
                End If

        End Select

        'finish settings
        If Not mbRangeNoEnd Then
            If mbRangeEndOccurence Then AddRecurringAttribute("COUNT", miRecurringCount)
            ' UNTIL is the end date plus one day minus one minute, marked Z. For example, an end
            ' date of 10 March 2024 gives UNTIL=20240310T235900Z.
            If mbRangeEndByDate AndAlso IsDate(msRecurRangeEndDate) Then
                Dim tempEndDate As Date = msRecurRangeEndDate
                tempEndDate = tempEndDate.AddDays(1)
                tempEndDate = tempEndDate.AddMinutes(-1)
                AddRecurringAttribute("UNTIL", FormatICSDate(tempEndDate) & "Z")
            End If
        End If

        ' Every attribute ends in ";", so only the final one is trimmed before the line is
        ' written.
        If msRecurString.Substring(msRecurString.Length - 1) = ";" Then msRecurString = msRecurString.Substring(0, msRecurString.Length - 1)
        AddLine(msRecurString)

    End Sub

    ''' <summary>
    ''' Builds the compact rule used on the ver10 path: a frequency code and interval, then a
    ''' space-separated list, then "#count" or an UNTIL date. For example, WEEKLY with Interval 2 on
    ''' Mo and We, ending after 5 occurrences, gives RRULE:W2 MO WE #5.
    ''' </summary>
    Private Sub BuildRecurringV10()

        Dim lsFinalRRULE As String
        Dim lsFREQ As String = ""
        Dim lsINTERVAL As String = ""
        Dim lsRANGEEND As String = ""
        Dim lsBYMONTHDAY As String = ""
        Dim lsBYMONTH As String = ""
        Dim lsUNTIL As String = ""
        Dim lsBYDAY As String = ""

        msRecurString = "RRULE:"

        miPattern = u.OverrideNull(mrowCalendar("Pattern"), 0)
        msRangeEndType = u.OverrideNull(mrowCalendar("RecurringEndType"), "")

        mbRangeNoEnd = False : mbRangeEndOccurence = False : mbRangeEndByDate = False
        If msRangeEndType = "NoEndDate" Then
            mbRangeNoEnd = True
            msRecurRangeEndDate = ""
        ElseIf msRangeEndType = "Occurence" Then
            mbRangeEndOccurence = True
            msRecurRangeEndDate = ""
        ElseIf msRangeEndType = "Date" Then
            mbRangeEndByDate = True
        End If

        miRecurringCount = u.OverrideNull(mrowCalendar("RecurringCount"), 0)
        msRecurRangeEndDate = u.OverrideNull(mrowCalendar("RecurringEndDate"), "")

        GetSettings()

        Select Case u.OverrideNull(mrowCalendar("Freq"))

            Case "DAILY"
                lsFREQ = "D"

                If mbDayPatternNumber Then
                    lsINTERVAL = miDays.ToString
                Else
                    ' With no positive Interval the daily rule is written with interval 1, so the
                    ' result is D1.
                    lsINTERVAL = 1
                End If

            Case "WEEKLY"
                lsFREQ = "W"
                lsINTERVAL = miWeeks
                Dim lsDayList As String = " "
                ' For WEEKLY the chosen days go into lsBYMONTH, the slot placed right after the
                ' frequency and interval, each followed by a space.
                If mbSunday Then lsBYMONTH = "SU "
                If mbMonday Then lsBYMONTH = lsBYMONTH & "MO "
                If mbTuesday Then lsBYMONTH = lsBYMONTH & "TU "
                If mbWednesday Then lsBYMONTH = lsBYMONTH & "WE "
                If mbThursday Then lsBYMONTH = lsBYMONTH & "TH "
                If mbFriday Then lsBYMONTH = lsBYMONTH & "FR "
                If mbSaturday Then lsBYMONTH = lsBYMONTH & "SA "

            Case "MONTHLY"
                lsFREQ = "M"
                If mbMonthDayPattern Then
                    lsFREQ = lsFREQ & "D"
                    lsBYMONTH = miDays & " "
                    lsINTERVAL = miMonths
                Else
                    lsFREQ = lsFREQ & "P"
                    ' The by-position form writes the week position followed by "+". For example,
                    ' position 2 over weekdays gives MP1 2+ MO TU WE TH FR #0 when there is no
                    ' end.
                    lsBYMONTH = miWeekRange & "+ "
                    Select Case miDayRange
                        Case 1 'DAY
                        Case 2 'WEEKDAY
                            lsBYDAY = "MO TU WE TH FR"
                        Case 3 'WEEKEND DAY
                            lsBYDAY = "SU SA"
                        Case 4 'SU
                            lsBYDAY = "SU"
                        Case 5 'MO
                            lsBYDAY = "MO"
                        Case 6 'TU
                            lsBYDAY = "TU"
                        Case 7 'WE
                            lsBYDAY = "WE"
                        Case 8 'TH
                            lsBYDAY = "TH"
                        Case 9 'FR
                            lsBYDAY = "FR"
                        Case 10 'SA
                            lsBYDAY = "SA"
                    End Select
                    lsINTERVAL = miMonths
                End If

            Case "YEARLY"
                lsFREQ = "Y"
                lsFREQ = lsFREQ & "M"
                ' The yearly rule writes the month number as its list. Only miDayRange 2 to 10 add
                ' days after it.
                lsBYMONTH = miMonthRange & " "
                Select Case miDayRange
                    Case 1 'DAY
                    Case 2 'WEEKDAY
                        lsBYDAY = "MO TU WE TH FR"
                    Case 3 'WEEKEND DAY
                        lsBYDAY = "SU SA"
                    Case 4 'SU
                        lsBYDAY = "SU"
                    Case 5 'MO
                        lsBYDAY = "MO"
                    Case 6 'TU
                        lsBYDAY = "TU"
                    Case 7 'WE
                        lsBYDAY = "WE"
                    Case 8 'TH
                        lsBYDAY = "TH"
                    Case 9 'FR
                        lsBYDAY = "FR"
                    Case 10 'SA
                        lsBYDAY = "SA"
                End Select
                ' An Interval of 0 is raised to 1 so the frequency code never carries a zero
                ' interval.
                If miYears = 0 Then miYears = 1
                lsINTERVAL = miYears

        End Select

        'finish settings
        If Not mbRangeNoEnd Then
            ' COUNT becomes "#n". An end by date with a valid date replaces it with the UNTIL
            ' string. No end at all writes "#0".
            If mbRangeEndOccurence Then lsRANGEEND = "#" & miRecurringCount
            If mbRangeEndByDate Then
                If IsDate(msRecurRangeEndDate) Then
                    Dim tempEndDate As Date = msRecurRangeEndDate
                    tempEndDate = tempEndDate.AddDays(1)
                    tempEndDate = tempEndDate.AddMinutes(-1)
                    lsUNTIL = FormatICSDate(tempEndDate) & "Z"
                    lsRANGEEND = ""
                End If
            End If
        Else
            lsRANGEEND = "#0"
        End If

        ' Parts are joined as frequency and interval, a space, then the list, then the day names
        ' with a trailing space, then the end marker, in that order.
        lsFinalRRULE = lsFREQ & lsINTERVAL & " "
        If lsBYMONTH <> "" Then lsFinalRRULE = lsFinalRRULE & lsBYMONTH
        If lsBYDAY <> "" Then lsFinalRRULE = lsFinalRRULE & lsBYDAY & " "
        If lsRANGEEND <> "" Or lsUNTIL <> "" Then lsFinalRRULE = lsFinalRRULE & lsRANGEEND & lsUNTIL

        msRecurString &= lsFinalRRULE

        If msRecurString.Substring(msRecurString.Length - 1) = ";" Then msRecurString = msRecurString.Substring(0, msRecurString.Length - 1)
        AddLine(msRecurString)

    End Sub

    Private Sub AddRecurringAttribute(ByVal Attribute As String, ByVal Value As String)
        msRecurString &= Attribute & "=" & Value & ";"
    End Sub

    ''' <summary>
    ''' Copies the recurrence columns of mrowCalendar into the protected pattern fields according to
    ''' Freq. Flags set to True here are not cleared for other frequencies, except the seven weekday
    ''' flags that WEEKLY resets.
    ''' </summary>
    Protected Sub GetSettings()

        Select Case u.OverrideNull(mrowCalendar("Freq"))

            Case "DAILY"
                mbDayPattern = True
                ' An Interval of 0 or null marks an every-weekday daily rule rather than a
                ' numbered one.
                If u.OverrideNull(mrowCalendar("Interval"), 0) > 0 Then
                    mbDayPatternNumber = True
                    miDays = u.OverrideNull(mrowCalendar("Interval"), 0)
                Else
                    mbDayPatternWeekday = True
                End If

            Case "WEEKLY"
                mbWeekPattern = True
                miWeeks = u.OverrideNull(mrowCalendar("Interval"), 0)
                mbSunday = False : mbMonday = False : mbTuesday = False : mbWednesday = False : mbThursday = False : mbFriday = False : mbSaturday = False
                If u.OverrideNull(mrowCalendar("Su"), 0) <> 0 Then mbSunday = True
                If u.OverrideNull(mrowCalendar("Mo"), 0) <> 0 Then mbMonday = True
                If u.OverrideNull(mrowCalendar("Tu"), 0) <> 0 Then mbTuesday = True
                If u.OverrideNull(mrowCalendar("We"), 0) <> 0 Then mbWednesday = True
                If u.OverrideNull(mrowCalendar("Th"), 0) <> 0 Then mbThursday = True
                If u.OverrideNull(mrowCalendar("Fr"), 0) <> 0 Then mbFriday = True
                If u.OverrideNull(mrowCalendar("Sa"), 0) <> 0 Then mbSaturday = True

            Case "MONTHLY"
                mbMonthPattern = True

                miMonths = u.OverrideNull(mrowCalendar("Interval"), 0)

                ' A positive ByMonthDay makes this a day-of-month rule. Otherwise BySetPos and the
                ' day columns describe a weekday position.
                If u.OverrideNull(mrowCalendar("ByMonthDay"), 0) > 0 Then
                    mbMonthDayPattern = True
                    msMonthPattern = "Day"
                    miDays = u.OverrideNull(mrowCalendar("ByMonthDay"), 0)
                Else
                    mbMonthWeekPattern = True
                    msMonthPattern = "Week"

                    Dim bySetPos As Integer = u.OverrideNull(mrowCalendar("BySetPos"), 0)
                    ' -1 is stored as 5 so the position stays positive in miWeekRange.
                    ' BuildRecurring turns 5 back into -1.
                    If bySetPos = -1 Then bySetPos = 5
                    miWeekRange = bySetPos

                    Dim msu As Int16 = u.OverrideNull(mrowCalendar("Su"), 0)
                    Dim mmo As Int16 = u.OverrideNull(mrowCalendar("Mo"), 0)
                    Dim mtu As Int16 = u.OverrideNull(mrowCalendar("Tu"), 0)
                    Dim mwe As Int16 = u.OverrideNull(mrowCalendar("We"), 0)
                    Dim mth As Int16 = u.OverrideNull(mrowCalendar("Th"), 0)
                    Dim mfr As Int16 = u.OverrideNull(mrowCalendar("Fr"), 0)
                    Dim msa As Int16 = u.OverrideNull(mrowCalendar("Sa"), 0)

                    ' All five weekdays set gives code 2, even when weekend days are also set.
                    ' Sunday with Saturday gives 3. Otherwise the last set day in
                    ' Sunday-to-Saturday order wins, so Mo and Th give 8. With no day set,
                    ' miDayRange keeps its previous value.
                    If mmo = 1 And mtu = 1 And mwe = 1 And mth = 1 And mfr = 1 Then
                        miDayRange = 2 'WEEKDAY
                    ElseIf msu = 1 And msa = 1 Then
                        miDayRange = 3 'WEEKEND DAY
                    Else
                        If msu = 1 Then miDayRange = 4 'SU
                        If mmo = 1 Then miDayRange = 5 'MO
                        If mtu = 1 Then miDayRange = 6 'TU
                        If mwe = 1 Then miDayRange = 7 'WE
                        If mth = 1 Then miDayRange = 8 'TH
                        If mfr = 1 Then miDayRange = 9 'FR
                        If msa = 1 Then miDayRange = 10 'SA
                    End If
                End If

            Case "YEARLY"
                mbYearPattern = True
                ' Interval falls back to 1 for YEARLY, unlike the 0 fallback of the other
                ' frequencies.
                miYears = u.OverrideNull(mrowCalendar("Interval"), 1)
                miMonthRange = u.OverrideNull(mrowCalendar("ByMonth"), 0)

                ' The yearly rule follows the same split as MONTHLY: a positive ByMonthDay means a
                ' fixed date in miMonthRange, otherwise a week position with a day code.
                If u.OverrideNull(mrowCalendar("ByMonthDay"), 0) > 0 Then
                    mbYearDatePattern = True
                    msYearPattern = "Date"
                    miDay = u.OverrideNull(mrowCalendar("ByMonthDay"), 0)
                Else
                    mbYearWeekPattern = True
                    msYearPattern = "Week"

                    Dim bySetPos As Integer = u.OverrideNull(mrowCalendar("BySetPos"), 0)
                    If bySetPos = -1 Then bySetPos = 5
                    miWeekRange = bySetPos

                    Dim msu As Int16 = u.OverrideNull(mrowCalendar("Su"), 0)
                    Dim mmo As Int16 = u.OverrideNull(mrowCalendar("Mo"), 0)
                    Dim mtu As Int16 = u.OverrideNull(mrowCalendar("Tu"), 0)
                    Dim mwe As Int16 = u.OverrideNull(mrowCalendar("We"), 0)
                    Dim mth As Int16 = u.OverrideNull(mrowCalendar("Th"), 0)
                    Dim mfr As Int16 = u.OverrideNull(mrowCalendar("Fr"), 0)
                    Dim msa As Int16 = u.OverrideNull(mrowCalendar("Sa"), 0)

                    If mmo = 1 And mtu = 1 And mwe = 1 And mth = 1 And mfr = 1 Then
                        miDayRange = 2 'WEEKDAY
                    ElseIf msu = 1 And msa = 1 Then
                        miDayRange = 3 'WEEKEND DAY
                    Else
                        If msu = 1 Then miDayRange = 4 'SU
                        If mmo = 1 Then miDayRange = 5 'MO
                        If mtu = 1 Then miDayRange = 6 'TU
                        If mwe = 1 Then miDayRange = 7 'WE
                        If mth = 1 Then miDayRange = 8 'TH
                        If mfr = 1 Then miDayRange = 9 'FR
                        If msa = 1 Then miDayRange = 10 'SA
                    End If
                End If

        End Select

    End Sub
End Class
End Namespace

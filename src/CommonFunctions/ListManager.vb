' Builds the lookup lists a client asks for in one remote call and returns each one in the
' response data under its own name. The client sends the list names separated by "|". Most lists
' come from the spInitLoad stored procedure. Four names are built here instead: timeZones from the
' Win32 zone table, companyBlockoutDays expanded to one row per calendar day, timesheets from
' spLoadTimePeriods, and cfFieldSets. Every query shares the inherited oData object, so each query
' clears the parameters left by the one before it.
Imports System.Globalization
Imports com.TheSilentGroup.Fluorine

Namespace CommonFunctions
Public Class ListManager
    Inherits RemoteObjectHandler

    ''' <summary>
    ''' If initRequest fails, the response goes back without any list data. Otherwise each requested
    ''' name is handled in the order sent, and setEndTime is called before the response is returned.
    ''' </summary>
    Public Function loadStandardLists(request As ASObject) As ASObject
        If Not initRequest(request, True) Then Return response

        'array of list names ordered in the correct sequence
        Dim lists As String() = parms("lists").ToString.Split("|")

        ' For example, "preferences|timeZones" first runs spInitLoad with @List = "preferences"
        ' and then builds the time zone table, giving two entries in data.
        For x As Integer = 0 To lists.Length - 1
            'special case, these functions exist outside the scope of the other lists and need special formatting
            If lists(x) = "timeZones" Then
                Dim timeZoneData = New ASObject
                ' Time zone rows are wrapped in an object under "rows", so the client reads them
                ' differently from the DataTable lists.
                timeZoneData.Add("rows", loadTimezones.ToArray)

                data.Add(lists(x), timeZoneData)

            ElseIf lists(x) = "companyBlockoutDays" Then
                ' Both dates are passed as MinValue so the default date range applies. The
                ' optional arguments not given keep their defaults: company calendars only, no
                ' all-day adjustment, events loaded here, and special blockouts on.
                Dim blockOutData = getBlockOutOnScheduleAll(,,, DateTime.MinValue, DateTime.MinValue,)

                data.Add(lists(x), blockOutData)
            ElseIf lists(x) = "timesheets" Then
                Dim blockOutData = getTimeSheets()
                data.add(lists(x), blockOutData)
            ElseIf lists(x) = "cfFieldSets" Then
                Dim blockOutData = getCFFieldSets()
                data.add(lists(x), blockOutData)
            Else
                ' Clears parameters left over from the previous list or from one of the
                ' special-case helpers.
                oData.RemoveParameters()
                Dim listname As String = lists(x)
                oData.AddParameter("@List", listname)
                ' Each list can have its own request parameter named "CheckTime_" plus the list
                ' name, such as CheckTime_preferences.
                oData.AddParameter("@CheckTime", DBValue(OverrideBlank(parms("CheckTime_" & lists(x)))))
                oData.AddParameter("@CompanyKey", companyKey)
                oData.AddParameter("@UserKey", userKey)
                Dim dt As DataTable = oData.ExecuteDataTable("spInitLoad")
                ' For preferences, the first returned row gets its WebDAVServerOptions column
                ' overwritten with the options string built by Functions for this company. The row
                ' is edited before addData runs, so the client receives the replaced value.
                If lists(x) = "preferences" Then
                    If oData.Populated Then
                        If dt.Rows.Count > 0 Then
                            Dim dr As DataRow = dt.Rows(0)
                            If dr IsNot Nothing Then
                                Dim [of] As New Functions
                                Dim wo = [of].GetWebDAVServerOptions(companyKey, 0)
                                dr.BeginEdit()
                                dr("WebDAVServerOptions") = wo.optionsString
                                dr.EndEdit()
                            End If
                        End If

                    End If
                End If
                ' Lists from spInitLoad appear in the response only when oData reports Populated.
                ' The four special lists above are added without that check.
                addData(lists(x), dt)
            End If
        Next

        setEndTime()
        Return response

    End Function
    ''' <summary>
    ''' Adds the table under its list name only when the last query reported data, so an empty list
    ''' leaves no key at all.
    ''' </summary>
    Private Sub addData(ByVal listName As String, ByRef dt As DataTable)
        If oData.Populated Then
            data.Add(listName, dt)
        End If
    End Sub

    ''' <summary>
    ''' Returns one object per Win32 time zone, sorted with Win32TimeZoneComparer. Each object holds
    ''' the display names, offsets in minutes, the daylight transition rules, and the actual
    ''' transition dates for each year near the current one.
    ''' </summary>
    Private Function loadTimezones() As ArrayList

        Dim tzHash As New ArrayList
        Dim daylight As DaylightTime

        Dim zones() As Win32TimeZone = TimeZones.GetTimeZones
        Array.Sort(zones, New Win32TimeZoneComparer)

        For Each z As Win32TimeZone In zones
            Dim zoneHash As New ASObject
            zoneHash.Add("timeZone", z.DisplayName)
            zoneHash.Add("index", z.Index)
            zoneHash.Add("standardAbbreviation", z.StandardAbbreviation)
            zoneHash.Add("standardName", z.StandardName)
            zoneHash.Add("standardOffset", z.StandardOffset.TotalMinutes)
            zoneHash.Add("daylightAbbreviation", z.DaylightAbbreviation)
            zoneHash.Add("daylightName", z.DaylightName)
            zoneHash.Add("daylightOffset", z.DaylightOffset.TotalMinutes)
            zoneHash.Add("standardAlways", z.standardAlways)
            zoneHash.Add("displayName", z.DisplayName)
            Dim daylightStart As New ASObject
            If Not (IsNothing(z.daylightTimeChangeStart)) Then
                ' Month is shifted to count from zero, so month 3 is sent as 2.
                daylightStart.Add("month", z.daylightTimeChangeStart.month - 1)
                daylightStart.Add("dayOfWeek", z.daylightTimeChangeStart.dayOfWeek)
                daylightStart.Add("dayOfWeekIndex", z.daylightTimeChangeStart.dayOfWeekIndex)
                ' Subtracts the standard offset from the transition hour. For example, a 2-hour
                ' transition with a standard offset of -5 hours gives 2 - (-5) = 7.
                daylightStart.Add("hours", z.daylightTimeChangeStart.timeOfDay.TotalHours - z.StandardOffset.TotalHours)
                zoneHash.Add("daylightStart", daylightStart)
            End If
            Dim daylightEnd As New ASObject
            If Not (IsNothing(z.daylightTimeChangeEnd)) Then
                daylightEnd.Add("month", z.daylightTimeChangeEnd.month - 1)
                daylightEnd.Add("dayOfWeek", z.daylightTimeChangeEnd.dayOfWeek)
                daylightEnd.Add("dayOfWeekIndex", z.daylightTimeChangeEnd.dayOfWeekIndex)
                ' The end transition subtracts the daylight offset instead, because that offset is
                ' in force when the clock changes back.
                daylightEnd.Add("hours", z.daylightTimeChangeEnd.timeOfDay.TotalHours - z.DaylightOffset.TotalHours)
                zoneHash.Add("daylightEnd", daylightEnd)
            End If

            Dim years As New ASObject

            ' Covers 31 years, from ten years back to twenty ahead, each keyed by its year number.
            ' Years where GetDaylightChanges returns Nothing are left out.
            For t As Integer = -10 To 20
                daylight = z.GetDaylightChanges(Now.AddYears(t).Year)
                If Not IsNothing(daylight) Then
                    Dim yearHash As New ASObject
                    ' The start date is shifted by the negated standard offset and the end date by
                    ' the negated daylight offset, matching the hours rule above.
                    yearHash.Add("startDate", daylight.Start.AddMinutes(z.StandardOffset.TotalMinutes * -1))
                    yearHash.Add("endDate", daylight.End.AddMinutes(z.DaylightOffset.TotalMinutes * -1))
                    years.Add(Now.AddYears(t).Year, yearHash)
                End If
            Next

            zoneHash.Add("years", years)

            tzHash.Add(zoneHash)
        Next

        Return tzHash

    End Function

    ''' <summary>
    ''' Returns the company's custom field sets, or Nothing when the procedure reports no data.
    ''' </summary>
    Private Function getCFFieldSets() As DataTable

        oData.RemoveParameters()
        oData.AddParameter("@CompanyKey", companyKey)
        dt = oData.ExecuteDataTable("spCF_InitLoadFieldSets")
        If oData.Populated Then
            Return dt
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Turns calendar events into a table with one row for each calendar day an event touches,
    ''' keyed by a yyyyMMdd string. When no eventData is given, events are loaded here from all
    ''' company calendars through MobileCalendarManager, using the user's session time zone.
    ''' </summary>
    Function getBlockOutOnScheduleAll(Optional ByVal companyOnly As Boolean = True, Optional ByVal adjustAllDay As Boolean = False, Optional ByVal eventData As Array = Nothing, Optional ByVal startDate As DateTime = Nothing, Optional ByVal endDate As DateTime = Nothing, Optional specialBlockout As Boolean = True) As DataTable

        Dim evtStartDate As DateTime
        Dim evtEndDate As DateTime
        Dim evtEventName As String
        Dim evtLength As Long
        Dim CalendarDate As DateTime
        Dim DayFormat As String
        Dim evtEventStart As DateTime
        Dim evtEventEnd As DateTime
        If eventData Is Nothing Then
            Dim os As New DBSession
            os.Load("user", userKey)
            ' The session is loaded for the current user only so its TimeZoneIndex can be passed
            ' to the calendar manager.
            Dim cm As New MobileCalendarManager(companyKey, userKey, Web.HttpContext.Current.Application, "ListManagerGetBlockoutDays", os.TimeZoneIndex, 1033, False, "", "", False)
            oData.RemoveParameters()
            oData.AddParameter("@CompanyKey", companyKey)
            oData.AddParameter("@CompanyOnly", DBBoolValue(companyOnly))
            Dim dt As DataTable = oData.ExecuteDataTable("spCalendarManagerGetAllCompanyCalendars")
            Dim calendars As Array = getArrayFromDataTable(dt)
            Dim calIDs As New ArrayList

            ' calIDs is passed to updateDisplayCalendar once for each calendar row, and its
            ' contents then go to getEvents as the calendar list.
            For Each a As ASObject In calendars
                cm.updateDisplayCalendar(calIDs, OverrideBlank(a("CMFolderKey"), 0, ""), True, a)
            Next

            'determine default start/end dates
            If startDate = DateTime.MinValue Then
                ' Defaults step back one month and one day from today. Company-only requests step
                ' back two more years and extend five years forward; other requests extend one
                ' year. For example, today minus 1 month and 1 day in year Y becomes the start in
                ' year Y-2 and the end in year Y+3.
                startDate = Today.AddMonths(-1)
                startDate = startDate.AddDays(-1)
                If companyOnly = True Then
                    startDate = startDate.AddYears(-2)
                End If
            End If
            If endDate = DateTime.MinValue Then
                If companyOnly = True Then
                    endDate = startDate.AddYears(5)
                Else
                    endDate = startDate.AddYears(1)
                End If

            End If
            eventData = cm.getEvents(calIDs.ToArray, startDate, endDate, True, False, False, False, True, False, False, False, specialBlockout)
        End If

        'setup table holding event, one row per day, multiple row per event if it crosses days (or midnight)
        Dim td As New DataTable

        'setup naming of columns
        With td.Columns
            .Add("CalendarDate", Type.GetType("System.String"))
            .Add("UserKey", Type.GetType("System.Int64"))
            .Add("Subject", Type.GetType("System.String"))
            .Add("EventStart", Type.GetType("System.DateTime"))
            .Add("EventEnd", Type.GetType("System.DateTime"))
            .Add("TimeZoneIndex", Type.GetType("System.Int64"))
            .Add("AllDayEvent", Type.GetType("System.Int64"))
            .Add("CalendarKey", Type.GetType("System.Int64"))
            .Add("CompanyKey", Type.GetType("System.Int64"))
        End With

        'meetings returned one enumeration for each user with events this job assigned to
        For Each d As ASObject In eventData
            ' This local hides the class userKey; a missing or zero key becomes -1.
            Dim userKey As Long = OverrideBlank(d("userKey"), 0, "")
            If userKey = 0 Then
                userKey = -1
            End If

            'events are returned for each day with events for this user - a collection of events for the day
            Dim evts As Array = d("events")

            If Not (evts Is Nothing) Then

                'each of these instances is one day with a collection of events
                For Each e As ASObject In evts

                    Dim evt As ASObject = e("data")

                    If Not (evt Is Nothing) Then

                        ' The original start and end times are kept for the EventStart and
                        ' EventEnd columns. evtStartDate and evtEndDate are adjusted below only to
                        ' choose which days get rows.
                        evtEventStart = evt("EventStart")
                        evtEventEnd = evt("EventEnd")

                        'determine actual event length
                        evtStartDate = evt("EventStart")
                        evtEndDate = evt("EventEnd")
                        evtEventName = evt("Subject")
                        evtLength = DateDiff(DateInterval.Minute, evtStartDate, evtEndDate)
                        ' Length in whole days from the minute span, always at least 1. For
                        ' example, 3000 minutes gives Floor(2.08) + 1 = 3 days. An end before the
                        ' start gives zero or less, which is clamped to 1
                        ' below.
                        evtLength = Math.Floor(evtLength / 1440) + 1
                        If evtLength <= 0 Then
                            evtLength = 1
                        End If

                        'adjust for all day events
                        If adjustAllDay Then
                            ' For all-day events, a start after noon moves to the next day and an
                            ' end before noon moves to the previous day. For example, a start at
                            ' 23:00 on day 1 produces its first row on day 2.
                            If OverrideBlank(evt("AllDayEvent"), 0, "") = 1 Then
                                'adjust start date
                                If Hour(evt("EventStart")) > 12 Then
                                    evtStartDate = DateAdd(DateInterval.Day, 1, evt("EventStart"))
                                End If
                                'adjust end date
                                If Hour(evt("EventEnd")) < 12 Then
                                    evtEndDate = DateAdd(DateInterval.Day, -1, evt("EventEnd"))
                                End If
                            End If
                        End If

                        'identify days to populate
                        evtStartDate = evtStartDate.ToShortDateString
                        ' The last day is the truncated end, never before the truncated start,
                        ' so each event yields one row for each calendar day it touches.
                        evtEndDate = evtEndDate.Date
                        If evtEndDate < evtStartDate Then
                            evtEndDate = evtStartDate
                        End If

                        'loop through each day and add record to table
                        CalendarDate = evtStartDate
                        ' Adds a row and then advances one day, so an event from day 1 through day
                        ' 3 gives three rows that carry the same event times.
                        Do While CalendarDate <= evtEndDate

                            DayFormat = getDayFormat(CalendarDate)

                            'add new row to datatable
                            With td

                                Dim r As DataRow = td.NewRow
                                r("CalendarDate") = DayFormat
                                r("UserKey") = userKey
                                r("Subject") = evtEventName
                                r("EventStart") = evtEventStart
                                r("EventEnd") = evtEventEnd
                                ' A blank time zone index becomes 35; blank AllDayEvent and
                                ' CalendarKey values become 0.
                                r("TimeZoneIndex") = OverrideBlank(evt("TimeZoneIndex"), 35, "")
                                r("AllDayEvent") = OverrideBlank(evt("AllDayEvent"), 0, "")
                                r("CalendarKey") = OverrideBlank(evt("CalendarKey"), 0, "")
                                r("CompanyKey") = companyKey
                                .Rows.Add(r)

                            End With

                            CalendarDate = DateAdd(DateInterval.Day, 1, CalendarDate)

                        Loop

                    End If

                Next

            End If

        Next

        Return td

    End Function

    ''' <summary>
    ''' Builds a yyyyMMdd key by padding the month and the day to two digits, so month 3 and day 5
    ''' end in "0305". The year is not padded.
    ''' </summary>
    Public Function getDayFormat(ByVal dte As Date) As String
        Dim sDateTmp As String = ""
        Dim sTmp As String = ""
        sDateTmp = dte.Year
        sTmp = dte.Month
        If Len(sTmp) = 1 Then
            sTmp = "0" & sTmp
        End If
        sDateTmp &= sTmp
        sTmp = dte.Day
        If Len(sTmp) = 1 Then
            sTmp = "0" & sTmp
        End If
        getDayFormat = sDateTmp & sTmp
    End Function

    'timesheet functions
    Public Function getTimeSheets() As DataTable

        ' Drops and then creates the #TimePeriods temp table on the same connection.
        ' AutoCloseConnection is turned off first, so the table still exists when
        ' spLoadTimePeriods runs.
        Dim holdSQL As String = "if exists (select * from sysobjects where name = '#TimePeriods') drop table #TimePeriods"
        oData.RemoveParameters()
        oData.AutoCloseConnection = False
        oData.ExecNonQuery(CommandType.Text, holdSQL)

        holdSQL = "create table #TimePeriods"
        holdSQL &= " (BeginPeriod smalldatetime null,"
        holdSQL &= " EndPeriod smalldatetime null,"
        holdSQL &= " AlreadyCreated char(50) null)"
        oData.ExecNonQuery(CommandType.Text, holdSQL)

        ' Parameters are added only after the two text commands, because those commands ran with
        ' an empty parameter list.
        oData.AddParameter("@CompanyKey", companyKey)
        oData.AddParameter("@UserKey", userKey)
        Dim dt As DataTable = oData.ExecuteDataTable("spLoadTimePeriods")

        If oData.Populated Then
            Return dt
        Else
            Return Nothing
        End If

    End Function


End Class
End Namespace

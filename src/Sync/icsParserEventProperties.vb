Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Sync
    ''' <summary>
    ''' One calendar event as a sync item. Properties rather than fields, since the sync engine copies
    ''' items by reflection (the attendee lists, exception dates and original start, which it cannot copy, are
    ''' fields). Times are UTC, as tCalendar keeps them; originalStart is set (as text) only on an exception of a
    ''' series, and Nothing otherwise, as CalendarSync reads it.
    ''' lastSync is the LAST-MODIFIED time.
    ''' </summary>
    Public Class icsParserEventProperties
        Implements ISyncItem

        Public Property applicationItemKey As Long Implements ISyncItem.applicationItemKey
        Public Property dataStoreItemID As String = "" Implements ISyncItem.dataStoreItemID
        Public Property exchangeInstanceType As Integer Implements ISyncItem.exchangeInstanceType
        Public Property lastSync As Date Implements ISyncItem.lastSync
        Public Property itemAction As String = "" Implements ISyncItem.itemAction
        Public Property parentApplicationItemKey As Long
        Public Property userCMFolderKey As Long
        Public Property UID As String = "" Implements ISyncItem.UID
        Public Property GoogleUID As String = ""
        Public Property subject As String = ""
        Public Property description As String = ""
        Public Property location As String = ""
        Public Property eventStart As Date
        Public Property eventEnd As Date
        Public originalStart As String
        Public Property originalEnd As String = ""
        Public Property recurringEndDate As Object = ""
        Public Property exDate As String = ""
        Public Property allDay As Integer
        Public Property isPrivate As Integer
        Public Property showTimeAs As Integer
        Public Property blockOutOnSchedule As Integer
        Public Property reminderTime As Integer
        Public Property reminderAction As Integer
        Public Property deleted As Integer
        Public Property sequence As Integer
        Public Property attendeeStatus As Integer
        Public Property isAttendee As Integer
        Public Property organizerKey As Long
        Public Property organizerTimeZoneIndex As Integer
        Public Property modifiedOccurrences As Integer
        Public Property deletedOccurrences As Integer
        Public Property recurring As Integer
        Public Property freq As String = ""
        Public Property recurringEndType As String = ""
        Public Property recurringCount As Integer
        Public Property interval As Integer
        Public Property bySetPos As Integer
        Public Property byMonthDay As Integer
        Public Property byMonth As Integer
        Public Property su As Integer
        Public Property mo As Integer
        Public Property tu As Integer
        Public Property we As Integer
        Public Property th As Integer
        Public Property fr As Integer
        Public Property sa As Integer
        Public exDateList As Array = New Date() {}
        Public Property attendees As Array = New String() {}
        Public existingAttendees As Array

        Private u As New Utilities

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Fills the properties from a VEVENT or VTODO that icsParser read. Times with a TZID are taken in
        ''' that zone (a tz database name, or a Windows zone name of TimeZones), times without one in
        ''' timeZoneIndex; dates (all-day) as that zone's midnight, with the exclusive DTEND made the last day.
        ''' </summary>
        Public Sub New(ByVal component As Object, ByVal kind As icsParser.PARSER_COMPONENT, ByVal timeZoneIndex As Integer)
            Dim c As List(Of String()) = component
            Dim startLine As String() = If(c.Find(Function(l) l(0) = "DTSTART"), c.Find(Function(l) l(0) = "DUE"))
            Dim endLine As String() = If(If(c.Find(Function(l) l(0) = "DTEND"), c.Find(Function(l) l(0) = "DUE")), startLine)
            UID = icsParser.value(c, "UID")
            subject = text(icsParser.value(c, "SUMMARY"))
            description = text(icsParser.value(c, "DESCRIPTION"))
            location = text(icsParser.value(c, "LOCATION"))
            allDay = If(startLine(2).Length = 8, 1, 0)
            eventStart = toUTC(startLine, startLine(2), timeZoneIndex)
            eventEnd = toUTC(endLine, endLine(2), timeZoneIndex).AddDays(If(allDay = 1 And endLine(0) = "DTEND", -1, 0))
            For Each line As String() In icsParser.lines(c, "RECURRENCE-ID")
                originalStart = toUTC(line, line(2), timeZoneIndex).ToString()
            Next
            Dim dates As New List(Of Date)
            For Each line As String() In icsParser.lines(c, "EXDATE")
                dates.AddRange(line(2).Split(","c).Select(Function(v) toUTC(line, v, timeZoneIndex)))
            Next
            exDateList = dates.ToArray
            attendees = icsParser.lines(c, "ATTENDEE").Select(Function(l) Regex.Replace(l(2), "^mailto:", "", RegexOptions.IgnoreCase)).ToArray
            isPrivate = If({"PRIVATE", "CONFIDENTIAL"}.Contains(icsParser.value(c, "CLASS").ToUpper), 1, 0)
            showTimeAs = If(icsParser.value(c, "TRANSP").ToUpper = "TRANSPARENT", 1, 3)
            attendeeStatus = If(icsParser.value(c, "STATUS").ToUpper = "TENTATIVE", 1, If(icsParser.value(c, "STATUS").ToUpper = "CANCELLED", 3, 2))
            sequence = Val(icsParser.value(c, "SEQUENCE"))
            For Each line As String() In icsParser.lines(c, "LAST-MODIFIED")
                lastSync = toUTC(line, line(2), timeZoneIndex)
            Next
            ' A trigger before the start, such as -PT1H30M, is the reminder in minutes.
            For Each m As Match In Regex.Matches(icsParser.value(c, "TRIGGER"), "(\d+)([WDHM])")
                reminderTime += CInt(m.Groups(1).Value) * {1, 60, 1440, 10080}("MHDW".IndexOf(m.Groups(2).Value))
            Next

            Dim rule As String = icsParser.value(c, "RRULE").ToUpper
            If rule.Length = 0 Then Return
            Dim parts As Dictionary(Of String, String) = rule.Split(";"c).Select(Function(p) p.Split("="c)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0), Function(p) p(1))
            Dim localStart As Date = Date.ParseExact(startLine(2).Substring(0, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
            recurring = 1
            freq = parts("FREQ")
            interval = If(parts.ContainsKey("INTERVAL"), CInt(parts("INTERVAL")), 1)
            If parts.ContainsKey("BYSETPOS") Then bySetPos = CInt(parts("BYSETPOS"))
            If parts.ContainsKey("BYMONTHDAY") Then byMonthDay = CInt(parts("BYMONTHDAY").Split(","c)(0))
            If parts.ContainsKey("BYMONTH") Then byMonth = CInt(parts("BYMONTH").Split(","c)(0))
            ' BYDAY sets the weekday flags; a position before the day (2TU, -1FR) is the week of the month.
            For Each day As Match In Regex.Matches(If(parts.ContainsKey("BYDAY"), parts("BYDAY"), ""), "([+-]?\d*)(SU|MO|TU|WE|TH|FR|SA)")
                CallByName(Me, day.Groups(2).Value.ToLower, CallType.Let, 1)
                If day.Groups(1).Value.Length > 0 Then bySetPos = CInt(day.Groups(1).Value)
            Next
            ' What the rule leaves out is taken from the start: its weekday, day of the month and month;
            ' a daily rule on weekdays is the application's interval 0.
            If freq = "DAILY" And parts.ContainsKey("BYDAY") Then interval = 0
            If freq = "WEEKLY" And Not parts.ContainsKey("BYDAY") Then CallByName(Me, localStart.DayOfWeek.ToString.Substring(0, 2).ToLower, CallType.Let, 1)
            If (freq = "MONTHLY" Or freq = "YEARLY") And byMonthDay = 0 And Not parts.ContainsKey("BYDAY") Then byMonthDay = localStart.Day
            If freq = "YEARLY" And byMonth = 0 Then byMonth = localStart.Month
            If parts.ContainsKey("COUNT") Then
                recurringEndType = "Occurence"
                recurringCount = CInt(parts("COUNT"))
            ElseIf parts.ContainsKey("UNTIL") Then
                recurringEndType = "Date"
                recurringEndDate = Date.ParseExact(parts("UNTIL").Substring(0, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
            Else
                recurringEndType = "NoEndDate"
            End If
        End Sub

        ''' <summary>A date or date-time value of the line in UTC.</summary>
        Private Function toUTC(ByVal line As String(), ByVal value As String, ByVal timeZoneIndex As Integer) As Date
            Dim local As Date = Date.ParseExact(value.TrimEnd("Z"c), {"yyyyMMdd'T'HHmmss", "yyyyMMdd"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
            If value.EndsWith("Z") Then Return local
            Dim tzid As String = icsParser.param(line, "TZID")
            If tzid.Length > 0 Then
                Try
                    Return TimeZoneInfo.ConvertTimeToUtc(local, TimeZoneInfo.FindSystemTimeZoneById(tzid))
                Catch ex As Exception
                    Dim zone As Win32TimeZone = TimeZones.GetTimeZones().FirstOrDefault(Function(z) z.StandardName = tzid)
                    If zone IsNot Nothing Then timeZoneIndex = zone.Index
                End Try
            End If
            Return u.ToUTCTime(local, timeZoneIndex)
        End Function

        ''' <summary>A text value with its iCalendar escapes undone.</summary>
        Private Function text(ByVal value As String) As String
            Return Regex.Replace(value, "\\([nN,;\\])", Function(m) If(m.Groups(1).Value.ToUpper = "N", vbCrLf, m.Groups(1).Value))
        End Function
    End Class
End Namespace

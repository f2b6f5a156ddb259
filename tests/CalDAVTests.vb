Imports System.IO
Imports System.Text
Imports GALTEVIO.Framework
Imports GALTEVIO.Framework.Sync

''' <summary>
''' CalDAV: requests go in process through WJHttpHandler to Sync.CalDAV, as the web application hands
''' them on, behind the licence check with the time-zone rules that the application loads at start. User 9001
''' (cal9001) owns calendar 9101 "Work"; user 9002 owns 9102 "Team", which 9001 may only see.
''' </summary>
Public Class CalDAVTests
    Implements IDisposable

    ''' <summary>One request in process: verb, path, headers and body in; status, headers and body out.</summary>
    Private Class DavRequest
        Inherits Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' Fields filled once in the constructor and read back by the overrides that ASP.NET calls
        ''' while it processes the request.
        ''' </summary>
        Private ReadOnly verb, path As String
        Private ReadOnly body As Byte()
        Private ReadOnly headers As Dictionary(Of String, String)
        Private ReadOnly output As New MemoryStream
        ''' <summary>
        ''' Stays 200 unless the pipeline calls SendStatus, so a response that never sets a status
        ''' reads as 200.
        ''' </summary>
        Public Status As Integer = 200
        ''' <summary>
        ''' Case-insensitive, so the tests can look up a header such as "WWW-Authenticate" however
        ''' the handler capitalises it.
        ''' </summary>
        Public ReadOnly Sent As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal verb As String, ByVal path As String, ByVal headers As Dictionary(Of String, String), ByVal body As String)
            ' The base class gets the path without its leading slash and an empty query. Its
            ' StringWriter receives nothing, because SendResponseFromMemory is overridden to
            ' capture the body in output instead.
            MyBase.New(path.TrimStart("/"c), "", New StringWriter)
            Me.verb = verb
            Me.path = path
            Me.headers = headers
            Me.body = Encoding.UTF8.GetBytes(If(body, ""))
            ' Content-Length counts bytes, not characters: a body "ü" is 1 character but 2 UTF-8
            ' bytes. This writes into the caller's dictionary, so the value is later served as a
            ' known header.
            headers("Content-Length") = Me.body.Length
        End Sub

        Public ReadOnly Property Text As String
            Get
                ' Decodes everything written so far, so it is complete only after the response has
                ' been flushed, as Dav does.
                Return Encoding.UTF8.GetString(output.ToArray)
            End Get
        End Property

        Public Overrides Function GetHttpVerbName() As String
            Return verb
        End Function
        Public Overrides Function GetUriPath() As String
            Return path
        End Function
        Public Overrides Function GetRemoteAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            ' Known headers are looked up by the name ASP.NET gives the index. The dictionary uses
            ' the default comparer, so keys must be spelled exactly as those names, as with
            ' "Authorization" and "Content-Length".
            Return If(headers.ContainsKey(GetKnownRequestHeaderName(index)), headers(GetKnownRequestHeaderName(index)), Nothing)
        End Function
        Public Overrides Function GetUnknownRequestHeaders() As String()()
            ' Only names with no known index, such as "Depth", go here. Authorization and
            ' Content-Length are already served through GetKnownRequestHeader and are left out so
            ' they are not reported twice.
            Return headers.Where(Function(h) GetKnownRequestHeaderIndex(h.Key) < 0).Select(Function(h) New String() {h.Key, h.Value}).ToArray
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function
        ''' <summary>
        ''' Reporting the whole body as preloaded makes ASP.NET take it from GetPreloadedEntityBody
        ''' alone, so ReadEntityBody never needs an override.
        ''' </summary>
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            ' Only the code is kept; the status description is dropped.
            Status = statusCode
        End Sub
        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            ' A header sent twice under the same name keeps its last value.
            Sent(GetKnownResponseHeaderName(index)) = value
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            Sent(name) = value
        End Sub
        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
            ' Appends just the first length bytes of data, so chunks that the response sends in
            ' several calls join up in order.
            output.Write(data, 0, length)
        End Sub
    End Class

    Public Sub New()
        ' cal9001's stored password is the encrypted form of the same text that Dav sends by
        ' default, so Digest sign-in succeeds unless a test passes another password.
        Dim password As String = New Utilities().Encrypt("Cal9001!", True)
        ' INSERT IGNORE leaves existing rows with these keys untouched, so rows persist across
        ' tests and runs; that is why each test makes its own UIDs. REPLACE resets the session on
        ' every construction, so 9101's colour is always #336699 when the tests check it. cal9002
        ' gets no password.
        Sql("INSERT IGNORE INTO tUser (UserKey, CompanyKey, UserID, Password, FirstName, LastName, Email, TimeZoneIndex) VALUES " &
                "(9001, 1, 'cal9001', '" & password & "', 'Carl', 'Client', 'cal9001@cal.example', 35), (9002, 1, 'cal9002', NULL, 'Tess', 'Team', 'cal9002@cal.example', 35)",
            "INSERT IGNORE INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName) VALUES (9101, 1, 9001, 'Work'), (9102, 1, 9002, 'Team')",
            "REPLACE INTO tSession (Entity, EntityKey, Data) VALUES ('user', 9001, '{""CalendarColors"":""9101*#336699""}')")
        ' Paired with the call with registered:=False in Dispose.
        WebContext(registered:=True)
        ' Reads HttpContext.Current, so it must come after the call above. The Dav calls then
        ' create their own contexts.
        HttpContext.Current.Application("xmlTimeZones") = TimeZones.GetXmlTimeZones()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Teardown runs in the reverse order of setup. After any Dav call, HttpContext.Current is
        ' the last request's context.
        HttpContext.Current.Application.Remove("xmlTimeZones")
        WebContext(registered:=False)
    End Sub

    ''' <summary>The Authorization header a Digest client sends for the nonce CalDAV gives 127.0.0.1, with a new client nonce each time.</summary>
    Private Function Digest(ByVal verb As String, ByVal uri As String, ByVal user As String, ByVal password As String) As String
        ' The single hash step used for HA1, HA2 and the final response.
        Dim md5 = Function(t As String) New Encryptor().MD5Hash(t, "", True)
        Dim nonce As String = New MacWebDAVDigestAuthentication("", "127.0.0.1", verb).nonceValue()
        ' A fresh client nonce lets nc stay fixed at 00000001 on every call.
        Dim cnonce As String = Guid.NewGuid.ToString("N")
        ' response = MD5(HA1:nonce:nc:cnonce:qop:HA2), where HA1 = MD5(user:CalDAV:password) and
        ' HA2 = MD5(verb:uri). A wrong password changes only HA1, so the answer fails to match.
        Dim answer As String = md5(md5(user & ":CalDAV:" & password) & ":" & nonce & ":00000001:" & cnonce & ":auth:" & md5(verb & ":" & uri))
        ' Realm, nonce, uri, cnonce, nc and qop in the header must be the exact values hashed
        ' above, or the check fails.
        Return "Digest username=""" & user & """, realm=""CalDAV"", nonce=""" & nonce & """, uri=""" & uri & """, cnonce=""" & cnonce & """, nc=00000001, qop=auth, response=""" & answer & """"
    End Function

    Private Function Dav(ByVal verb As String, ByVal path As String, Optional ByVal body As String = Nothing, Optional ByVal depth As String = "1",
                         Optional ByVal password As String = "Cal9001!", Optional ByVal user As String = "cal9001") As DavRequest
        ' Depth is sent on every verb and defaults to "1". PROPFIND calls pass "0" to describe
        ' only the collection itself.
        Dim headers As New Dictionary(Of String, String) From {{"Depth", depth}}
        ' Passing password:=Nothing sends no Authorization header, which is how the tests draw the
        ' 401 challenge.
        If password IsNot Nothing Then headers("Authorization") = Digest(verb, path, user, password)
        Dim wr As New DavRequest(verb, path, headers, body)
        Dim context As New HttpContext(wr)
        ' Makes code that reads HttpContext.Current during processing see this request. It stays
        ' set after the call returns.
        HttpContext.Current = context
        Call New CommonFunctions.WJHttpHandler().ProcessRequest(context)
        ' Pushes the buffered status, headers and body through the DavRequest overrides; without
        ' it, Status, Sent and Text could miss output still held in the buffer.
        context.Response.Flush()
        Return wr
    End Function

    ''' <summary>
    ''' Wraps the given property lines in one VEVENT with CRLF endings, right after the UID line.
    ''' Vcal("a", "SUMMARY:X") gives seven lines. Calling it with no lines would leave an empty
    ''' line.
    ''' </summary>
    Private Function Vcal(ByVal uid As String, ByVal ParamArray lines() As String) As String
        Return "BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "BEGIN:VEVENT" & vbCrLf & "UID:" & uid & vbCrLf &
            String.Join(vbCrLf, lines) & vbCrLf & "END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf
    End Function

    ' A client signs in with Digest and lists its calendars, each in the user's colour for it; without the
    ' user's password it is challenged.
    <Fact>
    Public Sub ClientSignsInAndListsItsCalendars()
        ' Without credentials the home collection answers 401 with a Digest challenge in realm
        ' CalDAV.
        Dim anonymous As DavRequest = Dav("PROPFIND", "/caldav/cal9001/", password:=Nothing)
        Assert.Equal(401, anonymous.Status)
        Assert.StartsWith("Digest realm=""CalDAV""", anonymous.Sent("WWW-Authenticate"))
        Assert.Equal(401, Dav("PROPFIND", "/caldav/cal9001/", password:="wrong").Status)

        ' With Depth 1 the home lists the user's own calendar, the one the user may only see, and
        ' the activities feed, each addressed by folder key.
        Dim home As DavRequest = Dav("PROPFIND", "/caldav/cal9001/")
        Assert.Equal(207, home.Status)
        Assert.Contains("<d:href>/caldav/cal9001/9101/</d:href>", home.Text)
        Assert.Contains("<a:calendar-color>#336699</a:calendar-color>", home.Text)
        Assert.Contains("<d:href>/caldav/cal9001/9102/</d:href>", home.Text)
        Assert.Contains("<d:href>/caldav/cal9001/activities/</d:href>", home.Text)
    End Sub

    ' A calendar by the owner's folder name carries the user's colour and write right; another user's, by key, is read-only.
    <Fact>
    Public Sub CalendarByNameOrKeyWithRightsAndColour()
        ' Addressed by the folder name "Work" rather than its key.
        Dim own As String = Dav("PROPFIND", "/caldav/cal9001/Work/", depth:="0").Text
        Assert.Contains("<a:calendar-color>#336699</a:calendar-color>", own)
        Assert.Contains("<d:write/>", own)
        ' Another user's calendar still answers 207; only the write privilege is missing.
        Dim other As DavRequest = Dav("PROPFIND", "/caldav/cal9001/9102/", depth:="0")
        Assert.Equal(207, other.Status)
        Assert.DoesNotContain("<d:write/>", other.Text)
        Assert.Equal(404, Dav("PROPFIND", "/caldav/cal9001/Nowhere/").Status)
        ' By key, as the calendar home gives its href: the folder's name and the user's colour.
        Dim byKey As String = Dav("PROPFIND", "/caldav/cal9001/9101/", depth:="0").Text
        Assert.Contains("<d:displayname>Work</d:displayname>", byKey)
        Assert.Contains("<a:calendar-color>#336699</a:calendar-color>", byKey)
    End Sub

    ' A new event PUT shows in the calendar screen, one GET gives it, the calendar's GET holds it
    ' in one VCALENDAR, and a changed PUT replaces its subject.
    <Fact>
    Public Sub PutEventShowsInCalendarScreenAndFeeds()
        ' A unique UID, since rows from earlier runs stay in the database.
        Dim uid As String = "put-" & Guid.NewGuid.ToString & "@cal"
        ' The resource name x.ics differs from the UID. Later requests address the event as UID
        ' plus ".ics", so the stored event is found by its UID.
        Dim created As DavRequest = Dav("PUT", "/caldav/cal9001/Work/x.ics", Vcal(uid, "SUMMARY:Review", "DTSTART;TZID=Europe/Berlin:20240305T140000", "DTEND;TZID=Europe/Berlin:20240305T150000"))
        Assert.Equal(201, created.Status)
        Dim key As Long = Scalar("SELECT CalendarKey FROM tCalendar WHERE UID = '" & uid & "'")
        ' 14:00 in Berlin on 5 March 2024 (UTC+1) is stored as 13:00, so event times are kept in
        ' UTC.
        Assert.Equal(#3/5/2024 1:00:00 PM#, Scalar("SELECT EventStart FROM tCalendar WHERE CalendarKey = " & key))

        Dim cm As CalendarManager = Behind(New CalendarManager)
        cm.userKey = 9001
        ' Queries the calendar screen for March 2024 with only folder 9101 displayed; its rows
        ' come back under "Cal_9101".
        Dim view As ASObject = cm.getEvents(Request("displayCalendars", {Request("folderKey", 9101, "display", True)("parameters")}, "startDate", "2024-03-01", "endDate", "2024-03-31"))
        Assert.Contains(CType(view("data")("Cal_9101"), DataTable).Rows.Cast(Of DataRow), Function(r) r("CalendarKey") = key)

        Dim one As String = Dav("GET", "/caldav/cal9001/Work/" & uid & ".ics").Text
        Assert.Contains("SUMMARY:Review", one)
        ' Stored 13:00 UTC is written as 08:00 New York time, since the US was still at UTC−5
        ' before 10 March 2024.
        Assert.Contains("DTSTART;TZID=America/New_York:20240305T080000", one)
        Dim calendar As String = Dav("GET", "/caldav/cal9001/Work/").Text
        Assert.StartsWith("BEGIN:VCALENDAR", calendar)
        Assert.Contains("UID:" & uid, calendar)
        Assert.EndsWith("END:VCALENDAR" & vbCrLf, calendar)
        ' The href escapes the UID, so its "@" appears as %40.
        Assert.Contains("/caldav/cal9001/Work/" & Uri.EscapeDataString(uid) & ".ics", Dav("PROPFIND", "/caldav/cal9001/Work/").Text)

        ' A PUT to an existing resource answers 204 rather than 201. It also stores the new
        ' SEQUENCE and the changed subject.
        Assert.Equal(204, Dav("PUT", "/caldav/cal9001/Work/" & uid & ".ics", Vcal(uid, "SUMMARY:Review moved", "SEQUENCE:3", "DTSTART:20240306T140000Z", "DTEND:20240306T150000Z")).Status)
        Assert.Equal("Review moved", Scalar("SELECT Subject FROM tCalendar WHERE CalendarKey = " & key))
        Assert.Equal(3L, CLng(Scalar("SELECT Sequence FROM tCalendar WHERE CalendarKey = " & key)))
        ' An empty calendar-query REPORT returns the changed event.
        Assert.Contains("SUMMARY:Review moved", Dav("REPORT", "/caldav/cal9001/Work/", "<c:calendar-query xmlns:c=""urn:ietf:params:xml:ns:caldav""/>").Text)
    End Sub

    ' A calendar's GET writes every event, one organized in Berlin too, in the user's zone, the one VTIMEZONE it carries,
    ' whose TZID line names that zone alone; an all-day event keeps the date it has in its organizer's zone.
    <Fact>
    Public Sub CalendarGetWritesEveryEventInTheUsersZone()
        ' A second user with an event organized in Berlin, plus an all-day event, both attended
        ' into cal9001's Work folder through the attendee rows.
        Sql("INSERT IGNORE INTO tUser (UserKey, CompanyKey, UserID, FirstName, LastName, Email, TimeZoneIndex) VALUES (9003, 1, 'cal9003', 'Bea', 'Berlin', 'cal9003@cal.example', 110)",
            "INSERT IGNORE INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName) VALUES (9103, 1, 9003, 'Bea')",
            "INSERT IGNORE INTO tCalendar (CalendarKey, CompanyKey, Subject, EventStart, EventEnd, UID, DateCreated, LastModified) VALUES (9401, 1, 'From Berlin', '2024-03-12 09:00', '2024-03-12 10:00', 'berlin9401@cal', '2024-03-01', '2024-03-01')",
            "INSERT IGNORE INTO tCalendar (CalendarKey, CompanyKey, Subject, EventStart, EventEnd, AllDayEvent, UID, DateCreated, LastModified) VALUES (9402, 1, 'Fair', '2027-07-08 22:00', '2027-07-08 22:00', 1, 'berlin9402@cal', '2024-03-01', '2024-03-01')",
            "INSERT IGNORE INTO tCalendarAttendee (CalendarAttendeeKey, CalendarKey, Entity, EntityKey, CMFolderKey, Status) VALUES (9401, 9401, 'Organizer', 9003, 9103, 2), (9402, 9401, 'Attendee', 9001, 9101, 2), " &
                "(9403, 9402, 'Organizer', 9003, 9103, 2), (9404, 9402, 'Attendee', 9001, 9101, 2)")
        Dim uid As String = "own-" & Guid.NewGuid.ToString & "@cal"
        Dav("PUT", "/caldav/cal9001/Work/" & uid & ".ics", Vcal(uid, "SUMMARY:At home", "DTSTART:20240313T140000Z", "DTEND:20240313T150000Z"))
        Dim calendar As String = Dav("GET", "/caldav/cal9001/Work/").Text
        ' Stored 09:00 UTC on 12 March 2024 becomes 05:00, because New York was already on UTC−4
        ' after 10 March.
        Assert.Contains("DTSTART;TZID=America/New_York:20240312T050000", calendar)
        ' Stored 22:00 UTC on 8 July 2027 is midnight on 9 July in Berlin summer time (UTC+2). The
        ' date part alone keeps 9 July, even though in New York it would still be 8 July.
        Assert.Contains("DTSTART;TZID=America/New_York:20270709" & vbCrLf, calendar)
        ' Every TZID parameter in the output must have a matching VTIMEZONE line. The vbLf before
        ' "TZID:" makes the match a line start rather than another parameter.
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(calendar, ";TZID=([^:;]+)")
            Assert.Contains(vbLf & "TZID:" & m.Groups(1).Value & vbCrLf, calendar)
        Next
    End Sub

    ' A weekly series with an excluded date is stored with a deleted exception, and comes back with its EXDATE.
    <Fact>
    Public Sub RecurringEventKeepsItsExcludedDate()
        Dim uid As String = "rec-" & Guid.NewGuid.ToString & "@cal"
        ' Five weekly Monday occurrences from 4 March 2024, with 11 March excluded.
        Assert.Equal(201, Dav("PUT", "/caldav/cal9001/Work/" & uid & ".ics", Vcal(uid, "SUMMARY:Standup", "DTSTART:20240304T140000Z", "DTEND:20240304T143000Z",
                                                                                  "RRULE:FREQ=WEEKLY;BYDAY=MO;COUNT=5", "EXDATE:20240311T140000Z")).Status)
        ' The exclusion is stored as a child row whose ParentKey points at the series, flagged
        ' Deleted, with the excluded start in UTC.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tCalendar c JOIN tCalendar p ON p.CalendarKey = c.ParentKey WHERE p.UID = '" & uid & "' AND c.Deleted = 1 AND c.OriginalStart = '2024-03-11 14:00'"))
        Dim text As String = Dav("GET", "/caldav/cal9001/Work/" & uid & ".ics").Text
        ' The written rule gains an explicit INTERVAL=1.
        Assert.Contains("RRULE:FREQ=WEEKLY;INTERVAL=1;BYDAY=MO;COUNT=5", text)
        ' 14:00 UTC on 11 March is 10:00 in New York, which was on UTC−4 by then.
        Assert.Contains("EXDATE;TZID=America/New_York:20240311T100000", text)
        Dim again As New icsParser(text)
        ' Parsing the output back for the same zone index returns 14:00 UTC again, so the EXDATE
        ' survives a round trip.
        Assert.Equal(#3/11/2024 2:00:00 PM#, New icsParserEventProperties(again.events(0), icsParser.PARSER_COMPONENT.DDAY, 35).exDateList(0))
    End Sub

    ' A calendar the user may only see refuses a PUT; a missing event is 404 to GET and DELETE.
    <Fact>
    Public Sub ReadOnlyCalendarAndMissingEvent()
        ' cal9001 signs in by default and writes into cal9002's calendar, which it may only see;
        ' the PUT is refused and nothing is stored.
        Assert.Equal(403, Dav("PUT", "/caldav/cal9002/Team/ro.ics", Vcal("ro@cal", "SUMMARY:No", "DTSTART:20240305T140000Z", "DTEND:20240305T150000Z")).Status)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE UID = 'ro@cal'"))
        Assert.Equal(404, Dav("GET", "/caldav/cal9001/Work/missing@cal.ics").Status)
        Assert.Equal(404, Dav("DELETE", "/caldav/cal9001/Work/missing@cal.ics").Status)
    End Sub

    ' DELETE removes the event.
    <Fact>
    Public Sub DeleteRemovesTheEvent()
        Dim uid As String = "del-" & Guid.NewGuid.ToString & "@cal"
        Dav("PUT", "/caldav/cal9001/Work/" & uid & ".ics", Vcal(uid, "SUMMARY:Gone", "DTSTART:20240305T140000Z", "DTEND:20240305T150000Z"))
        Assert.Equal(204, Dav("DELETE", "/caldav/cal9001/Work/" & uid & ".ics").Status)
        ' The event row is gone entirely after DELETE, not just flagged.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE UID = '" & uid & "'"))
    End Sub

    ' A to-do PUT into the activities folder becomes an activity sent to the attendee's user, and DELETE removes it.
    ' The user (in Sydney) has no web session: the to-do is stored and read back in the user's own time.
    <Fact>
    Public Sub ActivityFromClient()
        ' A user with no tSession row, signing in with the same password text as cal9001.
        Sql("INSERT IGNORE INTO tUser (UserKey, CompanyKey, UserID, Password, FirstName, LastName, Email, TimeZoneIndex) VALUES " &
            "(9004, 1, 'cal9004', '" & New Utilities().Encrypt("Cal9001!", True) & "', 'Syd', 'Ney', 'cal9004@cal.example', 255)")
        Dim uid As String = "act-" & Guid.NewGuid.ToString & "@cal"
        ' Replace turns both BEGIN and END of the VEVENT into VTODO. DUE takes the place of DTEND.
        Dim todo As String = Vcal(uid, "SUMMARY:Call ACME", "DTSTART:20240306T140000Z", "DUE:20240306T143000Z", "ATTENDEE:mailto:cal9002@cal.example").Replace("VEVENT", "VTODO")
        Assert.Equal(201, Dav("PUT", "/caldav/cal9004/activities/" & uid & ".ics", todo, user:="cal9004").Status)
        Dim key As Long = Scalar("SELECT ActivityKey FROM tActivity WHERE UID = '" & uid & "'")
        ' The activity is assigned to the user who sent the PUT.
        Assert.Equal(9004L, CLng(Scalar("SELECT AssignedUserKey FROM tActivity WHERE ActivityKey = " & key)))
        ' The ATTENDEE's e-mail address resolves to user 9002.
        Assert.Equal(9002L, CLng(Scalar("SELECT UserKey FROM tActivityEmail WHERE ActivityKey = " & key)))
        ' 14:00 UTC on 6 March 2024 is 01:00 on 7 March in Sydney (UTC+11), so activities are
        ' stored in the user's local time, unlike events.
        Assert.Equal(#3/7/2024 1:00:00 AM#, Scalar("SELECT StartTime FROM tActivity WHERE ActivityKey = " & key))
        ' Activities are read back by ActivityKey, not by UID.
        Assert.Contains("TZID=Australia/Sydney:20240307T010000", Dav("GET", "/caldav/cal9004/activities/" & key & ".ics", user:="cal9004").Text)
        Assert.Equal(204, Dav("DELETE", "/caldav/cal9004/activities/" & key & ".ics", user:="cal9004").Status)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tActivity WHERE ActivityKey = " & key))
    End Sub

    ' The activities, tasks and forms folders are feeds of the user's items; tasks and forms are read-only.
    <Fact>
    Public Sub ActivityTaskAndFormFeeds()
        ' Seeds one activity, one task assigned to 9001 through tTaskUser, and one form, so each
        ' feed has an item to show.
        Sql("INSERT IGNORE INTO tActivity (ActivityKey, AssignedUserKey, Subject, ActivityDate, StartTime, EndTime, LastModified) VALUES (9201, 9001, 'Call Brand', '2024-03-06', '2024-03-06 09:00', '2024-03-06 09:30', '2024-03-01')",
            "INSERT IGNORE INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName) VALUES (9301, 1, 'P-9301', 'Launch')",
            "INSERT IGNORE INTO tTask (TaskKey, ProjectKey, TaskName, PlanStart, PlanComplete) VALUES (9311, 9301, 'Layout', '2024-03-04', '2024-03-08')",
            "INSERT IGNORE INTO tTaskUser (TaskUserKey, TaskKey, UserKey) VALUES (9311, 9311, 9001)",
            "INSERT IGNORE INTO tForm (FormKey, AssignedTo, Subject, DueDate) VALUES (9321, 9001, 'Change request', '2024-03-07')")
        Assert.Contains("SUMMARY:Call Brand", Dav("GET", "/caldav/cal9001/activities/").Text)
        Assert.Contains("SUMMARY:Layout", Dav("GET", "/caldav/cal9001/tasks/").Text)
        ' A single form is addressed by its FormKey.
        Assert.Contains("SUMMARY:Change request", Dav("GET", "/caldav/cal9001/forms/9321.ics").Text)
        Assert.Equal(403, Dav("PUT", "/caldav/cal9001/tasks/t.ics", Vcal("t@cal", "SUMMARY:No", "DTSTART:20240305T140000Z")).Status)
    End Sub

    ' The .ics attachment of a stored event, with the organizer's zone written from the time-zone rules; a build that
    ' fails leaves nothing of itself in a feed that goes on.
    <Fact>
    Public Sub IcsAttachmentOfStoredEvent()
        Dim uid As String = "att-" & Guid.NewGuid.ToString & "@cal"
        Dav("PUT", "/caldav/cal9001/Work/" & uid & ".ics", Vcal(uid, "SUMMARY:Lunch", "DTSTART:20240705T160000Z", "DTEND:20240705T170000Z", "ATTENDEE:mailto:cal9002@cal.example"))
        Dim attachment As New ICS(New DAL, "cal@example.com")
        ' Builds the attachment for the stored event as sent to attendee 9002.
        attachment.BuildICS(Scalar("SELECT CalendarKey FROM tCalendar WHERE UID = '" & uid & "'"), "Attendee", 9002, True, True, 35)
        Assert.True(attachment.FileBuilt)
        Dim text As String = Encoding.UTF8.GetString(attachment.ICSData)
        Assert.Contains(vbLf & "TZID:America/New_York" & vbCrLf, text)
        ' 16:00 UTC on 5 July 2024 is 12:00 in New York at UTC−4.
        Assert.Contains("DTSTART;TZID=America/New_York:20240705T120000", text)
        ' The organizer is the user whose PUT created the event.
        Assert.Contains("ORGANIZER;CN=Carl Client:MAILTO:cal9001@cal.example", text)
        Assert.Contains("MAILTO:cal9002@cal.example", text)

        Dim row As DataRow = New DAL().ExecuteDataRow(CommandType.Text, "SELECT * FROM tCalendar WHERE UID = '" & uid & "'")
        Dim feed As New ICS(New DAL, "cal@example.com")
        ' The first build adds one event to the feed.
        feed.BuildICS(row, True, False, 35)
        Dim modified As Object = row("LastModified")
        row("LastModified") = DBNull.Value
        ' With no LastModified, the build returns an empty string.
        Assert.Equal("", feed.BuildICS(row, False, False, 35))
        row("LastModified") = modified
        ' Counting "BEGIN:VEVENT" gives two: one from the first build and one from this one, so
        ' the failed build in between added nothing to the feed.
        Assert.Equal(2, feed.BuildICS(row, False, True, 35).Split({"BEGIN:VEVENT"}, StringSplitOptions.None).Length - 1)
    End Sub

    ' The Funambol VEVENT of parsed properties: all-day flag, absolute alarm and the vCalendar 1.0 rule, also after another
    ' rule; a monthly rule by weekday keeps its start, and a yearly rule's end moves as far as its start.
    <Fact>
    Public Sub FunambolEventFromProperties()
        ' An all-day Tuesday event from 5 March 2024 that repeats weekly on Tuesdays four times,
        ' with an alarm 15 minutes before.
        Dim props As New icsParserEventProperties(New icsParser(Vcal("f@cal", "SUMMARY:Lunch", "DTSTART;VALUE=DATE:20240305", "DTEND;VALUE=DATE:20240306",
                                                                     "RRULE:FREQ=WEEKLY;BYDAY=TU;COUNT=4", "BEGIN:VALARM", "TRIGGER:-PT15M", "END:VALARM")).events(0), icsParser.PARSER_COMPONENT.DDAY, 35)
        Dim builder As New ICS(New DAL, "cal@example.com")
        ' A weekly rule with no COUNT comes out as "#0". This build comes first on the same
        ' builder, so the later checks show it carries no rule over into the next build.
        Assert.Contains("RRULE:W1 TH #0", builder.BuildICS(New icsParserEventProperties(New icsParser(Vcal("g@cal", "SUMMARY:Gym", "DTSTART:20240307T160000Z",
                                                                     "DTEND:20240307T170000Z", "RRULE:FREQ=WEEKLY;BYDAY=TH")).events(0), icsParser.PARSER_COMPONENT.DDAY, 35), 35))
        Dim text As String = builder.BuildICS(props, 35)
        Assert.Contains("X-FUNAMBOL-ALLDAY:1", text)
        Assert.Contains("AALARM:", text)
        ' W1 TU #4: the weekly Tuesday rule with its count of four.
        Assert.Contains("RRULE:W1 TU #4", text)

        Dim rule = Function(line As String) builder.BuildICS(New icsParserEventProperties(New icsParser(Vcal("r@cal", "SUMMARY:Board", "DTSTART:20240312T160000Z",
                                                                     "DTEND:20240312T170000Z", line)).events(0), icsParser.PARSER_COMPONENT.DDAY, 35), 35)
        ' 12 March 2024 is the second Tuesday, and the written start keeps the input's 16:00 clock
        ' time.
        Assert.Contains("DTSTART;TZID=America/New_York:20240312T160000", rule("RRULE:FREQ=MONTHLY;BYDAY=2TU"))
        ' The written end is 12 May 2026 at 17:00, moved by the same amount as the start, with its
        ' time of day unchanged.
        Assert.Contains("DTEND;TZID=America/New_York:20260512T170000", rule("RRULE:FREQ=YEARLY;INTERVAL=2;BYMONTH=5"))
    End Sub

End Class

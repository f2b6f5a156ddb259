Imports GALTEVIO.Framework

''' <summary>
''' The calendar screen (CalendarManager). Users 8001 (organizer), 8002 and 8003 with their calendars
''' 8101-8103 and the public calendar 8110; each test adds its own rows in the 8000-8999 range.
''' </summary>
Public Class CalendarTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so this seeding runs before each
    ''' one. INSERT IGNORE leaves rows that already exist untouched, so repeated runs and repeated
    ''' tests do not fail on the fixed keys. Each user's DefaultCMFolderKey points at that user's
    ''' own calendar. Calendar 8110 has a NULL UserKey, and the list test expects it under "Public
    ''' Calendars".
    ''' </summary>
    Public Sub New()
        Sql("INSERT IGNORE INTO tUser (UserKey, CompanyKey, FirstName, LastName, Email, TimeZoneIndex, DefaultCMFolderKey) VALUES " &
                "(8001, 1, 'Olga', 'Organizer', 'olga@cal.example', 35, 8101), (8002, 1, 'Adam', 'Attendee', 'adam@cal.example', 35, 8102), " &
                "(8003, 1, 'Gina', 'Guest', 'gina@cal.example', 35, 8103)",
            "INSERT IGNORE INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName) VALUES (8101, 1, 8001, 'Olga'), (8102, 1, 8002, 'Adam'), " &
                "(8103, 1, 8003, 'Gina'), (8110, 1, NULL, 'Rooms')")
        WebContext(registered:=False)
    End Sub

    ''' <summary>
    ''' A new manager is built on every call, so flags set on one instance (useErrorCodes,
    ''' companyKey) never carry over to the next call. The user defaults to the organizer, 8001.
    ''' </summary>
    Private Function Cal(Optional ByVal user As Long = 8001) As CalendarManager
        Dim cm As CalendarManager = Behind(New CalendarManager)
        cm.userKey = user
        Return cm
    End Function

    ''' <summary>
    ''' Takes alternating name/value pairs and returns the "parameters" entry that Request builds
    ''' from them. That gives the record shape the manager reads for events, folders and attendees.
    ''' </summary>
    Private Function Obj(ByVal ParamArray pairs() As Object) As ASObject
        Return Request(pairs)("parameters")
    End Function

    Private Function Attendees(ByVal ParamArray keys() As Integer) As Object()
        ' Every key becomes an Attendee entry with Status 0. The organizer is not listed here, yet
        ' a save with two attendees gives three attendee rows, so the organizer's row comes from
        ' the save itself. An empty key list gives an empty array.
        Return keys.Select(Function(k) CObj(Obj("Entity", "Attendee", "EntityKey", k, "Status", 0))).ToArray()
    End Function

    ''' <summary>Saves an event of 8001 in calendar 8101 through updateEvent and gives its key.</summary>
    Private Function SaveEvent(ByVal subject As String, ByVal start As String, ByVal [end] As String, ByVal attendeeKeys() As Integer, ByVal ParamArray more() As Object) As Long
        ' CalendarKey 0 is the new-event case; SaveEvent asserts newCalendarEvent for it.
        ' Recurring starts at 0, and the extra pairs below can replace it.
        Dim ev As ASObject = Obj("CalendarKey", 0, "Subject", subject, "DBEventStart", start, "DBEventEnd", [end], "OrganizerKey", 8001, "ActualFolderKey", 8101, "Recurring", 0)
        ' The extra arguments are read as name/value pairs, so their count must be even. For
        ' example, "Recurring", 1, "Freq", "WEEKLY" sets two fields and overrides the default
        ' Recurring 0.
        For i As Integer = 0 To more.Length - 1 Step 2
            ev(more(i)) = more(i + 1)
        Next
        ' The application parameter must be present; without it the save is refused with -5, as
        ' SaveWithoutApplicationIsRefused shows.
        Dim reply As ASObject = Cal().updateEvent(Request("application", "wmjcalendarmanager", "event", ev, "attendees", Attendees(attendeeKeys), "eventDirty", True))
        Assert.Null(reply("errors"))
        Assert.True(reply("newCalendarEvent"))
        Return reply("calendarKey")
    End Function

    Private Function Rows(ByVal reply As ASObject, Optional ByVal table As String = "table") As DataTable
        ' Replies keep their DataTables under "data", keyed by table name; most replies use
        ' "table".
        Return reply("data")(table)
    End Function

    ' The event saved with two attendees shows in the calendar view, and its delete is queued for sync.
    <Fact>
    Public Sub SavedEventShowsInTheCalendarViewAndItsDeleteIsQueued()
        Dim key As Long = SaveEvent("Kick-off", "2024-03-05 14:00", "2024-03-05 15:00", {8002, 8003})
        ' Two attendees plus the organizer's own row.
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM tCalendarAttendee WHERE CalendarKey = " & key))
        ' An attendee's row is filed in that attendee's default calendar from the seed, 8102 for
        ' user 8001's guest 8002.
        Assert.Equal(8102L, Scalar("SELECT CMFolderKey FROM tCalendarAttendee WHERE EntityKey = 8002 AND CalendarKey = " & key))

        ' Events for a displayed calendar come back in a table named "Cal_" plus its folderKey.
        Dim view As ASObject = Cal().getEvents(Request("displayCalendars", {Obj("folderKey", 8101, "display", True, "loaded", False)},
                                                       "startDate", "2024-03-01", "endDate", "2024-03-31"))
        Assert.Contains(Rows(view, "Cal_8101").Rows.Cast(Of DataRow), Function(r) r("CalendarKey") = key AndAlso r("Subject") = "Kick-off")

        Dim deleted As ASObject = Cal().deleteEvent(Request("application", "wmjcalendarmanager", "calendarKey", key, "noEmail", True))
        Assert.Null(deleted("errors"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE CalendarKey = " & key))
        ' The newest sync row is taken, by the highest SyncCalendarKey. An event may have queued
        ' several rows, and only the last one should be the delete, "D".
        Assert.Equal("D", Scalar("SELECT Action FROM tSyncCalendar WHERE CalendarKey = " & key & " ORDER BY SyncCalendarKey DESC LIMIT 1"))
    End Sub

    ' Activities, tasks, forms, time entries and reminders load beside events under their key-range prefixes.
    <Fact>
    Public Sub CalendarViewLoadsActivitiesTasksFormsTimeAndReminders()
        ' Every row falls inside the March 2024 range that the view below asks for. The activity,
        ' task and form rows are all tied to user 8001.
        Sql("INSERT IGNORE INTO tActivity (ActivityKey, AssignedUserKey, Subject, ActivityDate, StartTime, EndTime) VALUES (8201, 8001, 'Call Brand', '2024-03-06', '2024-03-06 09:00', '2024-03-06 09:30')",
            "INSERT IGNORE INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName) VALUES (8301, 1, 'P-8301', 'Brand launch')",
            "INSERT IGNORE INTO tTask (TaskKey, ProjectKey, TaskName, PlanStart, PlanComplete) VALUES (8311, 8301, 'Layout', '2024-03-04', '2024-03-08')",
            "INSERT IGNORE INTO tTaskUser (TaskUserKey, TaskKey, UserKey) VALUES (8311, 8311, 8001)",
            "INSERT IGNORE INTO tForm (FormKey, AssignedTo, Subject, DueDate) VALUES (8321, 8001, 'Change request', '2024-03-07')",
            "INSERT IGNORE INTO tTime (TimeKey, UserKey, ProjectKey, WorkDate, StartTime, EndTime) VALUES ('00000000-0000-0000-0000-000000008331', 8001, 8301, '2024-03-06', '2024-03-06 10:00', '2024-03-06 12:00')")
        ' The reminder event is placed two days after the current UTC time, so it is still in the
        ' future whenever the test runs. Its start and end are equal.
        Dim future As String = Date.UtcNow.AddDays(2).ToString("yyyy-MM-dd HH:mm")
        SaveEvent("Reminded", future, future, {}, "ReminderTime", 15)

        ' A folder key is a prefix digit times 1,000,000,000 plus the user key. For example,
        ' 1000008001 = 1,000,000,000 + 8001 asks for user 8001's activities. Prefix 2 asks for
        ' tasks, 3 for forms and 6 for time entries. The answers come back in tables named Act_,
        ' Tsk_, Frm_ and Tim_ plus that key.
        Dim folders() As Object = {Obj("folderKey", 8101, "display", True), Obj("folderKey", 1000008001L, "display", True),
                                   Obj("folderKey", 2000008001L, "display", True), Obj("folderKey", 3000008001L, "display", True),
                                   Obj("folderKey", 6000008001L, "display", True)}
        Dim view As ASObject = Cal().getEvents(Request("displayCalendars", folders, "startDate", "2024-03-01", "endDate", "2024-03-31",
                                                       "showActivities", True, "showTasks", True, "showForms", True, "showTime", True, "includeReminderData", True))
        Assert.IsType(Of Date)(view("timeStamp"))
        Assert.Equal("Call Brand", Rows(view, "Act_1000008001").Rows(0)("Subject"))
        Assert.Equal("Layout", Rows(view, "Tsk_2000008001").Rows(0)("TaskName"))
        Assert.Equal("Change request", Rows(view, "Frm_3000008001").Rows(0)("Subject"))
        ' The time entry carries ProjectKey 8301, so its row comes back with the project's number.
        Assert.Equal("P-8301", Rows(view, "Tim_6000008001").Rows(0)("ProjectNumber"))
        ' The reminder event lies outside March 2024, yet the assertion expects it in the
        ' Reminders table. Reminder data is therefore not bounded by startDate and endDate.
        Assert.Contains(Rows(view, "Reminders").Rows.Cast(Of DataRow), Function(r) r("Subject") = "Reminded")
    End Sub

    ' The calendar list with the default calendar, and a new default that is included in sync.
    <Fact>
    Public Sub CalendarListsAndDefaultCalendar()
        ' Without the include flags, the list holds the user's own calendars and the public ones.
        Dim list As ASObject = Cal(8002).getAvailableCalendarList(Request("entity", "user"))
        Assert.Equal(8102L, list("defaultFolderKey"))
        Dim calendars = Rows(list).Rows.Cast(Of DataRow)
        ' The user's default calendar is marked with IsDefault 1 in the My Calendars section.
        Assert.Contains(calendars, Function(r) r("CMFolderKey") = 8102 AndAlso r("Section") = "My Calendars" AndAlso r("IsDefault") = 1)
        Assert.Contains(calendars, Function(r) r("CMFolderKey") = 8110 AndAlso r("Section") = "Public Calendars")
        ' The Flash client sends its include flags as booleans.
        Dim flagged As DataTable = Rows(Cal(8002).getAvailableCalendarList(Request("entity", "user", "includeOtherUserCalendars", True, "includePublicCalendars", True)))
        ' Distinct and OrderBy make the check independent of row order. Sorted by ordinal text,
        ' the three sections come out as My, Other, Public.
        Assert.Equal({"My Calendars", "Other Calendars", "Public Calendars"}, flagged.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Section"))).Distinct().OrderBy(Function(x) x).ToArray())

        Sql("INSERT IGNORE INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName) VALUES (8104, 1, 8002, 'Adam 2')")
        ' Moves user 8002's default to a second calendar that the user owns.
        Cal(8002).updateDefaultCalendar(Request("CMFolderKey", 8104))
        Assert.Equal(8104L, Scalar("SELECT DefaultCMFolderKey FROM tUser WHERE UserKey = 8002"))
        ' Making a calendar the default also adds a folder-user row that includes it in sync.
        Assert.Equal(1L, Scalar("SELECT IncludeInSync FROM tCMFolderUser WHERE CMFolderKey = 8104 AND UserKey = 8002"))
        ' User 8002 now owns two calendars, 8102 and 8104.
        Assert.Equal(2, Rows(Cal(8002).getUserCalendars(Request()), "userCalendars").Rows.Count)
        Sql("UPDATE tUser SET DefaultCMFolderKey = 8102 WHERE UserKey = 8002")
    End Sub

    ' The organizer may edit; an attendee without edit rights gets VIEW; attendees and calendars come with it.
    <Fact>
    Public Sub OpenEventGivesEditLevelByRights()
        Dim key As Long = SaveEvent("Review", "2024-04-02 14:00", "2024-04-02 15:00", {8002})
        Dim asOrganizer As ASObject = Cal().getEvent(Request("calendarKey", key))
        Assert.Equal(2, asOrganizer("editLevel"))
        Assert.Equal("Review", Rows(asOrganizer).Rows(0)("Subject"))
        ' The organizer's row and the one attendee's row.
        Assert.Equal(2, Rows(asOrganizer, "attendees").Rows.Count)
        ' The organizer's folder is the ActualFolderKey the event was saved with.
        Assert.Equal(8101L, asOrganizer("organizerFolderKey"))
        Assert.NotNull(Rows(asOrganizer, "organizerCalendars"))

        Dim asAttendee As ASObject = Cal(8002).getEvent(Request("calendarKey", key))
        Assert.Equal(1, asAttendee("editLevel"))
        ' For an attendee, the reply names that attendee's own calendar, where the attendee's copy
        ' is filed.
        Assert.Equal(8102L, asAttendee("userCMFolderKey"))
        ' Calendar 8101 belongs to a user, so the event is not public.
        Assert.False(asAttendee("isPublic"))
    End Sub

    ' A save without the application parameter is refused with -5.
    <Fact>
    Public Sub SaveWithoutApplicationIsRefused()
        Dim cm As CalendarManager = Cal()
        ' With error codes on, an error's message is the numeric code as text, which the
        ' assertions below compare against.
        cm.useErrorCodes = True
        Dim reply As ASObject = cm.updateEvent(Request("event", Obj("CalendarKey", 0, "Subject", "No app")))
        Assert.Equal("-5", reply("errors")(0)("message"))
        ' The refused save must write nothing.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE Subject = 'No app'"))
    End Sub

    ' Split: saving "this and following" of a weekly series starts a new series there, ends the old one the day before,
    ' and deletes the old series' exceptions from that date on.
    <Fact>
    Public Sub ThisAndFollowingSplitsTheSeries()
        ' A weekly series on Mondays, starting Monday 2024-05-06, with no end date.
        Dim series As Long = SaveEvent("Weekly", "2024-05-06 09:00", "2024-05-06 10:00", {8002}, "Recurring", 1, "Freq", "WEEKLY", "Interval", 1, "Mo", 1, "RecurringEndType", "NoEndDate")
        ' An exception is a separate event that points to the series through ParentKey and the
        ' occurrence's OriginalStart. This one moves the 05-13 occurrence, which lies before the
        ' split date.
        Dim early As Long = SaveEvent("Weekly moved", "2024-05-13 11:00", "2024-05-13 12:00", {}, "ParentKey", series, "OriginalStart", "2024-05-13 09:00")
        ' This exception moves the 05-27 occurrence, which lies after the split date and must be
        ' deleted by the split.
        Dim late As Long = SaveEvent("Weekly moved", "2024-05-27 11:00", "2024-05-27 12:00", {}, "ParentKey", series, "OriginalStart", "2024-05-27 09:00")

        ' The split is saved with a registered web context.
        WebContext(registered:=True)
        Dim request As New RemoteObjectRequest(1, 8001)
        request.addParam("application", "wmjcalendarmanager")
        ' CalendarKey and OldCalendarKey both name the series, and Following 1 asks for "this and
        ' following" from the 2024-05-20 occurrence on.
        request.addParam("event", Obj("CalendarKey", series, "OldCalendarKey", series, "Following", 1, "Subject", "Weekly later", "DBEventStart", "2024-05-20 09:00",
                                      "DBEventEnd", "2024-05-20 10:00", "OrganizerKey", 8001, "ActualFolderKey", 8101, "Recurring", 1, "Freq", "WEEKLY", "Interval", 1, "Mo", 1))
        request.addParam("attendees", Attendees(8002))
        Dim reply As ASObject = Cal().updateEvent(request)

        Assert.Null(reply("errors"))
        ' The client must reload, because a split changes more events than the one it saved.
        Assert.True(reply("refreshRequired"))
        Assert.Equal("Date", Scalar("SELECT RecurringEndType FROM tCalendar WHERE CalendarKey = " & series))
        ' The old series now ends on 05-19, one day before the 05-20 split date.
        Assert.Equal(#5/19/2024#, Scalar("SELECT RecurringEndDate FROM tCalendar WHERE CalendarKey = " & series))
        ' The exception dated 05-13 is before the split and stays.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE CalendarKey = " & early))
        ' The exception dated 05-27 is on or after the split and is deleted.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE CalendarKey = " & late))
        ' The new series starts at the split occurrence, keeps recurring, and carries over
        ' attendee 8002.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tCalendar c JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey AND a.EntityKey = 8002 " &
                                "WHERE c.Subject = 'Weekly later' AND c.Recurring = 1 AND c.EventStart = '2024-05-20 09:00'"))
    End Sub

    ' The rule is saved and the attendees are to be notified again.
    <Fact>
    Public Sub RecurrenceRuleIsSavedAndNoticesReset()
        Dim key As Long = SaveEvent("Standup", "2024-06-03 09:00", "2024-06-03 09:15", {8002})
        ' Marks every attendee as notified so that the reset below can be seen.
        Sql("UPDATE tCalendarAttendee SET NoticeSent = 1 WHERE CalendarKey = " & key)
        ' "Occurence" is spelled as the code spells it. The rule ends after 10 occurrences.
        Cal().updateRecurrence(Request("application", "wmjcalendarmanager",
                                       "recur", Obj("CalendarKey", key, "Recurring", 1, "Freq", "WEEKLY", "Interval", 1, "Mo", 1, "RecurringEndType", "Occurence", "RecurringCount", 10)))
        ' CONCAT_WS joins the three columns with '|' so that one scalar checks them all: Freq
        ' WEEKLY, count 10, Mo 1.
        Assert.Equal("WEEKLY|10|1", Scalar("SELECT CONCAT_WS('|', Freq, RecurringCount, Mo) FROM tCalendar WHERE CalendarKey = " & key))
        ' Changing the rule clears NoticeSent on every attendee row of the event.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendarAttendee WHERE NoticeSent IS NOT NULL AND CalendarKey = " & key))
    End Sub

    ' Deleting a series takes its exceptions; a user neither organizer nor attendee cannot delete (-3) and changes
    ' nothing; an attendee who leaves the series leaves its exceptions too, which stay.
    <Fact>
    Public Sub DeleteSeriesAndRefusedDelete()
        Dim series As Long = SaveEvent("Daily", "2024-07-01 08:00", "2024-07-01 08:30", {8002}, "Recurring", 1, "Freq", "DAILY", "Interval", 1)
        ' The exception moves the 07-02 occurrence and has the same attendee as the series.
        Dim child As Long = SaveEvent("Daily late", "2024-07-02 09:00", "2024-07-02 09:30", {8002}, "ParentKey", series, "OriginalStart", "2024-07-02 08:00")
        ' Builds a fresh request for each call. The delete is sent for the exception with
        ' deleteRecurring set, and it acts on the whole series.
        Dim whole = Function() Request("application", "wmjcalendarmanager", "calendarKey", child, "deleteRecurring", True, "noEmail", True)
        ' Rows are ordered by CalendarKey and then by EntityKey, so the series' attendees come
        ' before the exception's: "8001,8002,8001,8002".
        Dim attendees = Function() Scalar("SELECT GROUP_CONCAT(EntityKey ORDER BY CalendarKey, EntityKey) FROM tCalendarAttendee WHERE CalendarKey IN (" & series & "," & child & ")")

        Dim stranger As CalendarManager = Cal(8003)
        stranger.useErrorCodes = True
        ' User 8003 is neither organizer nor attendee, so the delete is refused with -3.
        Assert.Equal("-3", stranger.deleteEvent(whole())("errors")(0)("message"))
        Assert.Equal("8001,8002,8001,8002", attendees())
        ' The attendee's delete only removes that attendee from the series and from its exception.
        ' Both events remain with the organizer alone.
        Assert.Null(Cal(8002).deleteEvent(whole())("errors"))
        Assert.Equal("8001,8001", attendees())

        Cal().deleteEvent(whole())
        ' The organizer's delete removes both the series and its exception.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tCalendar WHERE CalendarKey IN (" & series & "," & child & ")"))
    End Sub

    ' An attendee who may not edit only leaves the event, which keeps its attachment (on company 8900's DORLEMEX
    ' server); the organizer's delete takes it.
    <Fact>
    Public Sub AnAttendeeWhoMayNotEditOnlyLeavesTheEvent()
        Dim key As Long = SaveEvent("Review", "2024-07-08 10:00", "2024-07-08 11:00", {8002, 8003})
        ' Company 8900 gets a storage server at the URL from the WebDAVServerURL app setting. The
        ' attachment row uses a plain INSERT, since it has no fixed key. Its Path names the
        ' event's folder.
        Sql("INSERT IGNORE INTO tCompany (CompanyKey, CompanyName) VALUES (8900, 'Calendar Files')",
            "INSERT IGNORE INTO tWebDavServer (WebDavServerKey, CompanyKey, URL, ClientFolder, ProjectFolder, Type) VALUES (8900, 8900, '" & New Utilities().GetAppSetting("WebDAVServerURL") & "', '1', '1', 0)",
            "INSERT IGNORE INTO tPreference (CompanyKey, WebDavServerKey) VALUES (8900, 8900)",
            $"INSERT INTO tAttachment (CompanyKey, AssociatedEntity, EntityKey, FileName, Path) VALUES (8900, 'Calendar', {key}, 'agenda.pdf', 'Calendar_{key}')")
        Dim storage As New WebDAV(8001, 8900, HttpContext.Current.Server, New ASObject, "")
        ' ignoreError lets this pass when the attachments root already exists from an earlier run.
        storage.newFolder("", WebDAV.ATTACHMENT_FOLDER, ignoreError:=True)
        ' The folder name matches the Path stored in the attachment row.
        storage.newFolder(WebDAV.ATTACHMENT_FOLDER, "Calendar_" & key)
        Dim attachments = Function() Scalar("SELECT COUNT(*) FROM tAttachment WHERE AssociatedEntity = 'Calendar' AND EntityKey = " & key)

        Dim attendee As CalendarManager = Cal(8002)
        ' The manager works with company 8900, whose preference points at the storage server
        ' created above.
        attendee.companyKey = 8900
        Assert.Null(attendee.deleteEvent(Request("application", "wmjcalendarmanager", "calendarKey", key, "noEmail", True))("errors"))
        ' Only attendee 8002 has left; the organizer and 8003 remain.
        Assert.Equal("8001,8003", Scalar("SELECT GROUP_CONCAT(EntityKey ORDER BY EntityKey) FROM tCalendarAttendee WHERE CalendarKey = " & key))
        ' Leaving does not delete the event, so its attachment row stays.
        Assert.Equal(1L, attachments())

        Dim organizer As CalendarManager = Cal()
        organizer.companyKey = 8900
        organizer.deleteEvent(Request("application", "wmjcalendarmanager", "calendarKey", key, "noEmail", True))
        ' The organizer's delete removes the event together with its attachment rows.
        Assert.Equal(0L, attachments())
    End Sub

    ' Each attendee gets the invitation with the event's .ics, and the attendees are marked as notified.
    <Fact>
    Public Sub InvitationsAreMailedWithIcsAndMarkedSent()
        Dim key As Long = SaveEvent("Launch", "2024-08-05 14:00", "2024-08-05 15:00", {8002, 8003})
        ' Empties the mail sink so that Received sees only the mails sent below.
        ClearFolder("sink")
        ' sendToAll mails every attendee; reloadAttendees makes the reply carry the attendee list
        ' read back from the database.
        Dim reply As ASObject = Cal().sendNotifications(Request("event", Obj("CalendarKey", key, "Subject", "Launch", "DBEventStart", "2024-08-05 14:00",
                                                                           "DBEventEnd", "2024-08-05 15:00", "ActualFolderKey", 8101),
                                                                "sendToAll", True, "newCalendarEvent", True, "reloadAttendees", True))
        Dim mails = Received()
        ' One mail per attendee and none to the organizer. The addresses are sorted so that send
        ' order does not matter.
        Assert.Equal({"adam@cal.example", "gina@cal.example"}, mails.Select(Function(m) m.To.Mailboxes.Single().Address).OrderBy(Function(a) a).ToArray())
        Assert.StartsWith("Calendar Event Notification: Launch", mails(0).Subject)
        Assert.Contains("You have been invited to the following meeting.", mails(0).HtmlBody)
        Dim ics As MimeKit.MimePart = mails(0).Attachments.OfType(Of MimeKit.MimePart)().Single()
        ' The calendar file is named after the event key.
        Assert.Equal("Event" & key & ".ics", ics.FileName)
        Dim text As String = New IO.StreamReader(ics.Content.Open()).ReadToEnd()
        ' The .ics names the organizer, and each attendee has PARTSTAT=NEEDS-ACTION because no
        ' answer has been given yet.
        Assert.Contains("ORGANIZER;CN=Olga Organizer:MAILTO:olga@cal.example", text)
        Assert.Contains("ATTENDEE;CN=""Adam Attendee"";PARTSTAT=NEEDS-ACTION", text)

        ' The reloaded list has all three rows, the organizer's included.
        Assert.Equal(3, Rows(reply, "attendees").Rows.Count)
        ' The Entity = 'Attendee' filter leaves out the organizer's row, so only the two mailed
        ' attendees are counted as notified.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM tCalendarAttendee WHERE NoticeSent = 1 AND Entity = 'Attendee' AND CalendarKey = " & key))
    End Sub

    ' The answer is stored, mailed to the organizer and queued for sync.
    <Fact>
    Public Sub AnswerIsStoredMailedAndQueued()
        Dim key As Long = SaveEvent("Offsite", "2024-09-10 09:00", "2024-09-10 17:00", {8002})
        ClearFolder("sink")
        WebContext(registered:=True)
        ' Status 2 is the accepted answer; the mail checked below says "has accepted".
        Cal(8002).updateAttendance(Request("application", "wmjcalendarmanager", "event", Obj("CalendarKey", key, "Subject", "Offsite", "OrganizerKey", 8001,
                                                                                             "DBEventStart", "2024-09-10 09:00", "DBEventEnd", "2024-09-10 17:00", "AttendeeStatus", 2),
                                           "status", 2, "comments", "Will attend"))
        Assert.Equal("2|Will attend", Scalar("SELECT CONCAT_WS('|', Status, Comments) FROM tCalendarAttendee WHERE EntityKey = 8002 AND CalendarKey = " & key))
        ' The answer is queued for sync as an attendance update for this attendee only.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tSyncCalendarAttendee WHERE AttendanceUpdate = 1 AND EntityKey = 8002 AND CalendarKey = " & key))
        Dim mail = Received().Single()
        ' The answer goes only to the organizer.
        Assert.Equal("olga@cal.example", mail.To.Mailboxes.Single().Address)
        Assert.StartsWith("Calendar Event Update: Offsite", mail.Subject)
        Assert.Contains("has accepted your meeting invitation", mail.HtmlBody)
    End Sub

    ' An activity and a time entry move on the calendar; a time entry on a submitted time sheet is refused (-4).
    <Fact>
    Public Sub ActivitiesAndTimeEntriesMove()
        ' The time sheet covers 2024-03-11 to 03-17 with Status 2, a range the refused move below
        ' lands in.
        Sql("INSERT IGNORE INTO tActivity (ActivityKey, AssignedUserKey, Subject, ActivityDate) VALUES (8401, 8001, 'Visit', '2024-03-05')",
            "INSERT IGNORE INTO tTime (TimeKey, UserKey, WorkDate) VALUES ('00000000-0000-0000-0000-000000008411', 8001, '2024-03-05')",
            "INSERT IGNORE INTO tTimeSheet (TimeSheetKey, UserKey, StartDate, EndDate, Status) VALUES (8421, 8001, '2024-03-11', '2024-03-17', 2)")
        Dim activity As ASObject = Cal().updateActivity(Request("activityKey", 8401, "activityDate", "2024-03-06", "startTime", "2024-03-06 09:00", "endTime", "2024-03-06 10:00"))
        ' The activity takes the new start time given in the request.
        Assert.Equal(#3/6/2024 9:00:00 AM#, Rows(activity).Rows(0)("StartTime"))

        Dim cm As CalendarManager = Cal()
        cm.useErrorCodes = True
        Dim moved As ASObject = cm.updateTime(Request("timeKey", "00000000-0000-0000-0000-000000008411", "workDate", "2024-03-07", "startTime", "2024-03-07 13:00", "endTime", "2024-03-07 15:00"))
        Assert.Null(moved("errors"))
        ' The hours are derived from the new times: 15:00 - 13:00 = 2.
        Assert.Equal(2D, CDec(Rows(moved).Rows(0)("ActualHours")))
        ' 2024-03-12 falls inside time sheet 8421, so the move is refused with -4.
        Dim refused As ASObject = cm.updateTime(Request("timeKey", "00000000-0000-0000-0000-000000008411", "workDate", "2024-03-12"))
        Assert.Equal("-4", refused("errors")(0)("message"))
        ' The refused move still returns the row, unchanged at the date of the earlier move,
        ' 03-07.
        Assert.Equal(#3/7/2024#, Rows(refused).Rows(0)("WorkDate"))
    End Sub

    ' A distribution group expands into its members not already listed.
    <Fact>
    Public Sub DistributionGroupExpandsIntoNewAttendees()
        Sql("INSERT IGNORE INTO tDistributionGroup (DistributionGroupKey, CompanyKey, GroupName) VALUES (8501, 1, 'Team')",
            "INSERT IGNORE INTO tDistributionGroupUser (DistributionGroupKey, UserKey) VALUES (8501, 8002), (8501, 8003)")
        ' The current list already has 8002, so of the group's two members only 8003 comes back.
        Dim reply As ASObject = Cal().getDistributionGroupUsers(Request("currentList", {Obj("Entity", "Attendee", "EntityKey", 8002)},
                                                                        "selectedGroups", {Obj("DistributionGroupKey", 8501)}))
        Assert.Equal({8003L}, Rows(reply).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("UserKey"))).ToArray())
        ' UserName is the first and last name joined by a space.
        Assert.Equal("Gina Guest", Rows(reply).Rows(0)("UserName"))
    End Sub

    ' An attendee busy at the time (an occurrence of a weekly series) is reported; at a free time there is no warning.
    <Fact>
    Public Sub ConflictsFoundAndNoneFound()
        ' A weekly Tuesday series starting 2024-09-24, 14:30-15:30. Its 10-01 occurrence, one week
        ' later, overlaps a 14:00-15:00 meeting that day.
        SaveEvent("Busy", "2024-09-24 14:30", "2024-09-24 15:30", {8002}, "ShowTimeAs", 3, "Recurring", 1, "Freq", "WEEKLY", "Interval", 1, "Tu", 1)
        Dim key As Long = SaveEvent("Planning", "2024-10-01 14:00", "2024-10-01 15:00", {8002})
        ' Here the times are passed as Date values rather than as strings.
        Dim clash As ASObject = Cal().checkForConflicts(Request("event", Obj("CalendarKey", key, "DBEventStart", #10/1/2024 2:00:00 PM#, "DBEventEnd", #10/1/2024 3:00:00 PM#,
                                                                            "TimeZoneIndex", 35, "Recurring", 0)))
        Assert.Contains("Adam Attendee", clash("warnings")(0)("message"))
        ' 16:00-17:00 does not overlap the 14:30-15:30 occurrence, so no warnings are returned.
        Dim free As ASObject = Cal().checkForConflicts(Request("event", Obj("CalendarKey", key, "DBEventStart", #10/1/2024 4:00:00 PM#, "DBEventEnd", #10/1/2024 5:00:00 PM#,
                                                                           "TimeZoneIndex", 35, "Recurring", 0)))
        Assert.Null(free("warnings"))
    End Sub

    ' Projects, companies and opportunities found to link, a company card and its open opportunities.
    <Fact>
    Public Sub LinkSearchFindsRecords()
        ' Every record contains "Brand", and the search below uses lower-case "brand". The project
        ' is assigned to user 8001, and both the company and the lead have 8001 as account
        ' manager.
        Sql("INSERT IGNORE INTO tCompany (CompanyKey, CompanyName, OwnerCompanyKey, AccountManagerKey, Phone) VALUES (8601, 'Brandworks', 1, 8001, '555-0101')",
            "INSERT IGNORE INTO tProject (ProjectKey, CompanyKey, ProjectNumber, ProjectName, ClientKey) VALUES (8611, 1, 'P-8611', 'Brand refresh', 8601)",
            "INSERT IGNORE INTO tAssignment (AssignmentKey, ProjectKey, UserKey) VALUES (8611, 8611, 8001)",
            "INSERT IGNORE INTO tLeadStatus (LeadStatusKey, LeadStatusName, Active) VALUES (8621, 'Open', 1)",
            "INSERT IGNORE INTO tLead (LeadKey, CompanyKey, ContactCompanyKey, Subject, LeadStatusKey, AccountManagerKey) VALUES (8631, 1, 8601, 'Brand rollout', 8621, 8001)")
        ' The area picks what is searched: 1 projects, 2 companies, 3 opportunities. Only the
        ' first row of each search is checked.
        Dim link = Function(area As Integer) Rows(Cal().linkSearch(Request("area", area, "searchText", "brand"))).Rows(0)
        ' A project's link text is its number, a space, then its name.
        Assert.Equal("P-8611 Brand refresh", link(1)("LinkDescription"))
        Assert.Equal(8601, link(2)("EntityKey"))
        Assert.Equal("Brand rollout", link(3)("LinkDescription"))
        Assert.Equal("555-0101", Rows(Cal().getCompanyData(Request("companyKey", 8601))).Rows(0)("Phone"))
        Assert.Equal(8631, Rows(Cal().checkForOpps(Request("contactCompanyKey", 8601, "asUserKey", 8001))).Rows(0)("EntityKey"))
    End Sub

    ' Keys found by UID, by parent and original start, and by subject and date.
    <Fact>
    Public Sub KeysFoundByUidParentAndSubject()
        Dim series As Long = SaveEvent("Sync me", "2024-11-04 09:00", "2024-11-04 10:00", {8002}, "Recurring", 1, "Freq", "DAILY", "Interval", 1)
        Dim child As Long = SaveEvent("Sync me later", "2024-11-05 11:00", "2024-11-05 12:00", {}, "ParentKey", series, "OriginalStart", "2024-11-05 09:00")
        ' The series and its exception share one UID.
        Sql("UPDATE tCalendar SET UID = 'abc8701@cal' WHERE CalendarKey IN (" & series & "," & child & ")",
            "INSERT IGNORE INTO tActivity (ActivityKey, AssignedUserKey, Subject, UID) VALUES (8711, 8001, 'Synced', 'act8711@cal')")
        Dim cm As CalendarManager = Cal()
        ' The UID lookup gives the series, not the exception that shares the UID.
        Assert.Equal(series, cm.getCalendarKeyByUID("abc8701@cal"))
        ' Exceptions are found by UID, parent key and the attendee's calendar, 8102.
        Dim children As DataView = cm.getCalendarKeysByUIDAndParentKey("abc8701@cal", series, 8102)
        Assert.Equal(child, CLng(children(0)("CalendarKey")))
        Assert.Equal(8711L, cm.getActivityKeyByUID("act8711@cal"))
        ' An exception is found by its parent and its occurrence's original start, 11-05 09:00.
        Assert.Equal(child, CLng(cm.getCalendarByParentOriginalStart(series, #11/5/2024 9:00:00 AM#)("CalendarKey")))
        Assert.Equal(series, cm.getCalendarKeyFromSubjectDate(Request("companyKey", 1, "userKey", 8001, "eventSubject", "Sync me",
                                                                      "eventStart", "2024-11-04 09:00:00", "eventEnd", "2024-11-04 10:00:00")))
        ' CalendarSync sends the times as dates.
        Assert.Equal(series, cm.getCalendarKeyFromSubjectDate(Request("companyKey", 1, "userKey", 8001, "eventSubject", "Sync me",
                                                                      "eventStart", #11/4/2024 9:00:00 AM#, "eventEnd", #11/4/2024 10:00:00 AM#)))
    End Sub

End Class

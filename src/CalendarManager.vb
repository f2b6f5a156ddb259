Imports com.TheSilentGroup.Fluorine
Imports com.TheSilentGroup.Fluorine.Amf3
Imports GALTEVIO.Framework.Calendar
Imports System.IO
Imports System.Collections.Generic
Imports GALTEVIO.Framework.Sync
Imports System.DirectoryServices
Imports WebDAVClient.Web

''' <summary>
''' Serves remote calendar requests that arrive as ASObject messages. Each public request method
''' calls initRequest, reads its arguments from parms, runs stored procedures or built SQL through
''' the shared getData helper, adds result tables to response and ends with setEndTime or
''' setResponse. Because getData is shared by every step, each query first clears it with
''' RemoveParameters, and output parameters or ReturnValue must be read before the next query.
''' Saving goes through updateEvent and then updateAttendees, updateLinks and the sync and folder
''' steps. Deletes can run through nested CalendarManager instances. The NoticeSent flags on
''' attendee rows decide who sendEmail mails next.
''' </summary>
Public Class CalendarManager
    Inherits RemoteObjectHandler

    ''' <summary>
    ''' These are the levels getEvent returns as editLevel. The literal values 2, 1 and 0 written
    ''' there match EDIT, VIEW and NONE. A new event always gets 2, without any rights lookup.
    ''' </summary>
    Public Const EVENT_EDIT_LEVEL_NONE As Integer = 0
    Public Const EVENT_EDIT_LEVEL_VIEW As Integer = 1
    Public Const EVENT_EDIT_LEVEL_EDIT As Integer = 2

    'Show Time As
    Public Const SHOW_TIME_AS_FREE = 1
    ''' <summary>
    ''' These are ShowTimeAs values, with free (1) just above. updateEvent sends 1 when the client
    ''' gives no value. getAttendeeConflicts skips attendee events whose ShowTimeAs is 1, so free
    ''' time never counts as a conflict.
    ''' </summary>
    Public Const SHOW_TIME_AS_TENTATIVE = 2
    Public Const SHOW_TIME_AS_BUSY = 3
    Public Const SHOW_TIME_AS_OUT_OF_OFFICE = 4

    'Calendar Folder Keys (IDs) for non-event items that get loaded into the event array as folders
    Public Const ACTIVITY_FOLDER_KEY = 1000000000
    ''' <summary>
    ''' These are bases for synthetic folder keys in displayCalendars. A key is its base plus a user
    ''' key, so 2000000005 means the tasks of user 5. getEvents tests the bases from the highest
    ''' down, so each key falls in the highest band it exceeds, and subtraction recovers the user
    ''' key. Keys below the activity base are real calendar folders. Negative keys are resource
    ''' calendars.
    ''' </summary>
    Public Const TASK_FOLDER_KEY = 2000000000
    Public Const FORM_FOLDER_KEY = 3000000000
    ''' <summary>
    ''' The form and time bases are beyond the Integer range, so these literals are Long. Values
    ''' compared with them must be Long too, which is why lFolderKey in getEvents is declared As
    ''' Long.
    ''' </summary>
    Public Const TIME_FOLDER_KEY = 6000000000

    'View By
    Public Const FOLDER_GROUP_BY_NONE = 0
    Public Const FOLDER_GROUP_BY_DEPARTMENT = 1
    Public Const FOLDER_GROUP_BY_OFFICE = 2

    Public Const SEND_NOTIFICATIONS_ALWAYS = 0
    Public Const SEND_NOTIFICATIONS_ASK = 1
    Public Const SEND_NOTIFICATIONS_NEVER = 2

    ''' <summary>
    ''' When True, appendError reports the short code (such as -1) instead of the message text.
    ''' Errors passed straight to MyBase.appendError, as nested-call errors are, bypass this switch.
    ''' </summary>
    Public useErrorCodes As Boolean = False

    ''' <summary>
    ''' Loads the items of each calendar the client wants shown, one result table per folder key.
    ''' Each table is named by a prefix for the item kind plus the key: Cal_, Act_, Tsk_, Frm_ or
    ''' Tim_. All queries share the startDate and endDate parameters. Reminder data is added once at
    ''' the end when requested. The server's current UTC time is returned as timeStamp.
    ''' </summary>
    Public Function getEvents(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        Dim blTimeStamp As DateTime
        ' The database clock is used first. If that query throws, the local clock converted to UTC
        ' takes its place, so timeStamp is always set.
        Try
            getData.RemoveParameters()
            blTimeStamp = getData.ExecScalar(CommandType.Text, "SELECT GETUTCDATE() AS TimeStamp")
        Catch ex As Exception
            blTimeStamp = Now.ToUniversalTime
        End Try
        response("timeStamp") = blTimeStamp

        ' autoRefresh arrives as 0/1 or blank. Blank becomes 0, which DBBool turns into False.
        Dim blAutoRefresh As Boolean = DBBool(OverrideBlank(parms("autoRefresh"), 0, ""))
        ' displayCalendars must be present, because the loop reads its Length directly. Each entry
        ' supplies folderKey, display and loaded, and each is defaulted when blank.
        Dim aryDisplayCalendars As System.Array = parms("displayCalendars")

        Dim blBlockOutOnly As Boolean = OverrideBlank(parms("blockOutOnly"), False, "")
        Dim blAllowPartialDayBlockouts As Boolean = OverrideBlank(parms("allowPartialDayBlockouts"), False, "")
        Dim blSpecialBlockout As Boolean = OverrideBlank(parms("specialBlockout"), False, "")

        Dim lFolderKey As Long
        Dim blDisplay As Boolean
        Dim blLoaded As Boolean

        For X As Integer = 0 To aryDisplayCalendars.Length - 1

            lFolderKey = OverrideBlank(aryDisplayCalendars(X)("folderKey"), 0, "")
            blDisplay = OverrideBlank(aryDisplayCalendars(X)("display"), False, "")
            blLoaded = OverrideBlank(aryDisplayCalendars(X)("loaded"), False, "")

            ' A calendar is queried only when it is shown and either not loaded yet or, on an
            ' auto-refresh, its key is below the activity base. Example: folderKey 2000000005 that
            ' is already loaded is skipped on an auto-refresh. folderKey 42 in the same state is
            ' read again, with @CheckTime.
            If blDisplay = True And (blLoaded = False Or (blAutoRefresh = True And lFolderKey < 1000000000)) Then

                If lFolderKey >= 0 Then

                    ' Order matters, because the bands are tested from the highest base down.
                    ' Example: 6000000012 exceeds TIME_FOLDER_KEY, so it gives user 12 and the
                    ' table Tim_6000000012. 3000000004 fails that test, exceeds FORM_FOLDER_KEY
                    ' and gives user 4 and the table Frm_3000000004.
                    If lFolderKey > TIME_FOLDER_KEY Then
                        ' Each special band also has its own show flag: showTime, showForms,
                        ' showTasks or showActivities. When the flag is off, the folder adds no
                        ' table at all, not even an empty one.
                        If OverrideBlank(parms("showTime"), False, "") Then
                            getData.RemoveParameters()
                            getData.AddParameter("@UserKey", lFolderKey - TIME_FOLDER_KEY)
                            getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                            getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                            addTable(getData.ExecuteDataTable("spCalendarManagerGetTime"), "Tim_" & lFolderKey)
                        End If

                    ElseIf lFolderKey > FORM_FOLDER_KEY Then
                        If OverrideBlank(parms("showForms"), False, "") Then
                            getData.RemoveParameters()
                            getData.AddParameter("@UserKey", lFolderKey - FORM_FOLDER_KEY)
                            getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                            getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                            addTable(getData.ExecuteDataTable("spCalendarManagerGetForms"), "Frm_" & lFolderKey)
                        End If

                    ElseIf lFolderKey > TASK_FOLDER_KEY Then
                        If OverrideBlank(parms("showTasks"), False, "") Then
                            getData.RemoveParameters()
                            getData.AddParameter("@UserKey", lFolderKey - TASK_FOLDER_KEY)
                            getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                            getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                            ' The task filters arrive as booleans and are converted to database
                            ' bit values. Note that completedPredOnly is sent as
                            ' @PredecessorsComplete.
                            getData.AddParameter("@ExcludeCompletedTasks", DBBoolValue(OverrideBlank(parms("excludeCompletedTasks"), False, "")))
                            getData.AddParameter("@PredecessorsComplete", DBBoolValue(OverrideBlank(parms("completedPredOnly"), False, "")))
                            addTable(getData.ExecuteDataTable("spCalendarManagerGetTasks"), "Tsk_" & lFolderKey)
                        End If

                    ElseIf lFolderKey > ACTIVITY_FOLDER_KEY Then
                        If OverrideBlank(parms("showActivities"), False, "") Then
                            getData.RemoveParameters()
                            getData.AddParameter("@UserKey", lFolderKey - ACTIVITY_FOLDER_KEY)
                            ' Activities are the only special band that sends the logged-in user
                            ' as well as the user taken from the folder key.
                            getData.AddParameter("@LoggedUserKey", userKey)
                            getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                            getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                            getData.AddParameter("@ExcludeCompletedActivities", DBBoolValue(OverrideBlank(parms("excludeCompletedActivities"), False, "")))
                            addTable(getData.ExecuteDataTable("spCalendarManagerGetActivities"), "Act_" & lFolderKey)
                        End If

                    Else
                        'Events only for public calendars
                        'Special case - if Blockout time sort by latest event modified regardless of calendar in order not to overwhelm front end on initial calls (DON'T CHANGE unless overloading isn't a factor)

                        If blSpecialBlockout Then
                            ' With specialBlockout, the folder goes to the blockout procedure.
                            ' That procedure gets the company, folder and dates but no user key,
                            ' and none of the include, check-time or blockout flags of the normal
                            ' branch. The table name keeps the same Cal_ form, so the client
                            ' treats both results alike.
                            getData.RemoveParameters()
                            getData.AddParameter("@CompanyKey", companyKey)
                            getData.AddParameter("@CMFolderKey", lFolderKey)
                            getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                            getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                            addTable(getData.ExecuteDataTable("spCalendarManagerGetEventsForBlockout"), "Cal_" & lFolderKey)
                        Else
                            getData.RemoveParameters()
                            getData.AddParameter("@UserKey", userKey)
                            getData.AddParameter("@CompanyKey", companyKey)
                            getData.AddParameter("@CMFolderKey", lFolderKey)
                            getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                            getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                            getData.AddParameter("@IncludeAddresses", DBBoolValue(OverrideBlank(parms("includeAddresses"), False, "")))
                            ' @CheckTime is added only on an auto-refresh. The two blockout flags
                            ' are added only when true, so otherwise the procedure's own defaults
                            ' apply.
                            If blAutoRefresh = True Then getData.AddParameter("@CheckTime", DBDateValue(parms("checkTime"), False))
                            If blBlockOutOnly = True Then getData.AddParameter("@BlockOutOnly", 1)
                            If blAllowPartialDayBlockouts = True Then getData.AddParameter("@AllowPartialDayBlockouts", 1)
                            addTable(getData.ExecuteDataTable("spCalendarManagerGetEvents"), "Cal_" & lFolderKey)
                        End If

                    End If


                Else 'Get Public Calendars Resources Only

                    ' A negative key means a resource calendar. The sign is flipped for
                    ' @CMFolderKey and @Resources is set, but the table name keeps the negative
                    ' key. Example: folderKey -7 queries folder 7 into the table Cal_-7.
                    getData.RemoveParameters()
                    getData.AddParameter("@UserKey", userKey)
                    getData.AddParameter("@CompanyKey", companyKey)
                    getData.AddParameter("@CMFolderKey", lFolderKey * -1)
                    getData.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
                    getData.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
                    getData.AddParameter("@Resources", 1)
                    If blAutoRefresh = True Then getData.AddParameter("@CheckTime", DBDateValue(parms("checkTime"), False))
                    addTable(getData.ExecuteDataTable("spCalendarManagerGetEvents"), "Cal_" & lFolderKey)

                End If 'lFolderKey >= 0

            End If 'Display = 1

        Next

        ' Reminders belong to the logged-in user, not to any folder above. They go into a single
        ' table named Reminders, added after all the folder tables.
        If OverrideBlank(parms("includeReminderData"), False, "") Then
            getData.RemoveParameters()
            getData.AddParameter("@UserKey", userKey)
            addTable(getData.ExecuteDataTable("sptCalendarReminderGetForUser"), "Reminders", "")
        End If

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Passing no key, or -1, means the session user. The procedure's return value is taken as the
    ''' default folder key, and a null result becomes 0.
    ''' </summary>
    Public Function getUserDefaultCalendar(Optional userKey As Long = -1) As Long

        If userKey = -1 Then
            userKey = Me.userKey
        End If

        getData.RemoveParameters()
        getData.AddParameter("@UserKey", userKey)
        getData.ExecNonQuery("spCalendarManagerEnsureUserDefaultCalendar")
        Return OverrideNull(getData.ReturnValue, 0)

    End Function

    ''' <summary>
    ''' Returns the calendars that a user, a distribution group or a resource can see. entity
    ''' defaults to user. Any other value than user, group or resource adds no table, but
    ''' defaultFolderKey is still reported.
    ''' </summary>
    Public Overridable Function getAvailableCalendarList(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        ' The default-calendar procedure runs on every call. Its key is added to the response only
        ' when it is above 0.
        Dim defaultFolderKey As Long = getUserDefaultCalendar()
        If defaultFolderKey > 0 Then
            response("defaultFolderKey") = defaultFolderKey
        End If

        Select Case OverrideBlank(parms("entity"), "user")

            Case "user", "group"

                Dim SQL As String

                ' A # temp table lives only as long as its database session. The CREATE and the
                ' procedure call that follows must therefore share one connection, which is why
                ' AutoCloseConnection is turned off just below. The procedure that runs next can
                ' then see #tAvailableCalendars.
                SQL = "CREATE TABLE #tAvailableCalendars"
                SQL = SQL & " (Section varchar(50) NULL,"
                SQL = SQL & " UserName varchar(200) NULL,"
                SQL = SQL & " CMFolderKey bigint NULL,"
                SQL = SQL & " FolderName varchar(200) NULL,"
                SQL = SQL & " UserKey int NULL,"
                SQL = SQL & " UserID varchar(100) NULL,"
                SQL = SQL & " Color varchar(50) NULL,"
                SQL = SQL & " SyncFolderKey int NULL,"
                SQL = SQL & " SyncDirection smallint NULL,"
                SQL = SQL & " IsDefault tinyint NULL,"
                SQL = SQL & " IncludeInSync tinyint NULL,"
                SQL = SQL & " CanAdd tinyint NULL,"
                SQL = SQL & " GroupKey int NULL,"
                SQL = SQL & " GroupName varchar(200) NULL,"
                SQL = SQL & " BlockoutAttendees tinyint NULL,"
                SQL = SQL & " GoogleUserID varchar(100) NULL,"
                SQL = SQL & " GooglePassword varchar(250) NULL,"
                SQL = SQL & " GoogleSyncDirection smallint NULL,"
                SQL = SQL & " GoogleSyncFolderKey int NULL,"
                SQL = SQL & " GoogleSyncFolderName varchar(500) NULL,"
                SQL = SQL & " GoogleAccessCode varchar(2000) NULL,"
                SQL = SQL & " GoogleRefreshToken varchar(2000) NULL,"
                SQL = SQL & " FolderID varchar(6000) NULL,"
                SQL = SQL & " GoogleLastSync datetime NULL,"
                SQL = SQL & " GoogleCalDAVEnabled tinyint NULL)"
                ' This must be off before the CREATE runs. If the connection closed after it, the
                ' temp table would be gone before the procedure call.
                getData.AutoCloseConnection = False

                getData.RemoveParameters()
                getData.ExecNonQuery(CommandType.Text, SQL, False)

                If OverrideBlank(parms("entity")) = "group" Then
                    getData.RemoveParameters()
                    getData.AddParameter("@DistributionGroupKey", OverrideBlank(parms("entityKey"), 0, ""))
                    addTable(getData.ExecuteDataTable("spCalendarManagerGetGroupCalendar"))
                Else
                    getData.RemoveParameters()
                    ' entityKey defaults to the session user. Each include flag defaults to 1, so
                    ' leaving them out lists every kind of calendar. GroupBy defaults to 0.
                    getData.AddParameter("@UserKey", OverrideBlank(parms("entityKey"), userKey, ""))
                    getData.AddParameter("@IncludeOtherUserCalendars", OverrideBlank(parms("includeOtherUserCalendars"), 1, ""))
                    getData.AddParameter("@IncludePersonalCalendars", OverrideBlank(parms("includePersonalCalendars"), 1, ""))
                    getData.AddParameter("@IncludePublicCalendars", OverrideBlank(parms("includePublicCalendars"), 1, ""))
                    getData.AddParameter("@IncludePublicBlockoutAttendeeCalendars", OverrideBlank(parms("includePublicBlockoutAttendeeCalendars"), 1, ""))
                    getData.AddParameter("@GroupBy", OverrideBlank(parms("groupBy"), 0, ""))
                    addTable(getData.ExecuteDataTable("spCalendarManagerGetAvailableCalendars"))
                End If

                ' Restores the default, so later queries in this request close their connections
                ' again. The resource case never changes the flag.
                getData.AutoCloseConnection = True

            Case "resource"
                getData.RemoveParameters()
                getData.AddParameter("@CalendarResourceKey", OverrideBlank(parms("entityKey"), 0, ""))
                addTable(getData.ExecuteDataTable("spCalendarManagerGetResourceCalendar"))

        End Select

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Loads one event together with its manage list, links, attachments, attendees and the
    ''' caller's rights. The event can be named by calendarKey or by UID. A userKey sent in the
    ''' request replaces the session value for the rest of this request, including the rights lookup
    ''' and the organizer and user calendar lists.
    ''' </summary>
    Public Function getEvent(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        Dim calendarKey As Long = OverrideBlank(parms("calendarKey"), 0, "")
        userKey = OverrideBlank(parms("userKey"), userKey, "")

        ' A new event has no record, so the lookup is skipped and calendarKey stays as sent (0
        ' when absent).
        If OverrideBlank(parms("newEvent"), False, "") = False Then

            getData.RemoveParameters()
            getData.AddParameter("@CalendarKey", calendarKey)
            getData.AddParameter("@UID", OverrideBlank(parms("UID")))
            getData.AddParameter("@CMFolderKey", DBValue(OverrideBlank(parms("CMFolderKey"), -1, ""), -1))
            getData.AddParameter("@ParentOnly", OverrideBlank(parms("parentOnly"), 0, ""))
            getData.AddParameter("@Application", OverrideBlank(parms("application"), ""))
            Dim dtEvent As DataTable = getData.ExecuteDataTable("spCalendarManagerGetEvent")

            ' Only a UID lookup replaces calendarKey, and only with the first row's key. With an
            ' empty UID, the key that was sent is kept even if the procedure returned rows.
            If getData.Populated And OverrideBlank(parms("UID")).Length > 0 Then
                If dtEvent.Rows.Count > 0 Then
                    calendarKey = OverrideNull(dtEvent.Rows(0)("CalendarKey"), 0)
                End If
            End If

            addTable(dtEvent)

        End If

        'API call doesn't need this
        If Not OverrideBlank(parms("abbreviated"), False, "") Then

            ' Abbreviated calls skip only these three tables. Attendees and, for existing events,
            ' rights are still loaded.
            getData.RemoveParameters()
            getData.AddParameter("@UserKey", userKey)
            getData.AddParameter("@CalendarKey", calendarKey)
            addTable(getData.ExecuteDataTable("spCalendarManagerGetManageUsers"), "manageList")

            getData.RemoveParameters()
            getData.AddParameter("@CalendarKey", calendarKey)
            addTable(getData.ExecuteDataTable("spCalendarManagerGetEventLinks"), "links")

            getData.RemoveParameters()
            getData.AddParameter("@AssociatedEntity", "Calendar")
            getData.AddParameter("@EntityKey", calendarKey)
            addTable(getData.ExecuteDataTable("sptAttachmentGetEntityList"), "attachments")

        End If

        ' Attendees are loaded in every case, for new and abbreviated calls too.
        addTable(getEventAttendees(calendarKey), "attendees")

        If OverrideBlank(parms("newEvent"), False, "") Then

            response("editLevel") = 2

        Else

            ' The rights come back as output parameters. They are all read right after
            ' ExecNonQuery and before any later query clears getData.
            getData.RemoveParameters()
            getData.AddParameter("@CalendarKey", calendarKey)
            getData.AddParameter("@UserKey", userKey)
            getData.AddParameter("@CanView", SqlDbType.TinyInt, ParameterDirection.Output)
            getData.AddParameter("@CanEdit", SqlDbType.TinyInt, ParameterDirection.Output)
            getData.AddParameter("@IsPublic", SqlDbType.TinyInt, ParameterDirection.Output)
            getData.AddParameter("@ActualFolderName", SqlDbType.VarChar, ParameterDirection.Output, 200)
            getData.AddParameter("@UserCMFolderKey", SqlDbType.Int, ParameterDirection.Output)
            getData.AddParameter("@UserFolderName", SqlDbType.VarChar, ParameterDirection.Output, 200)
            getData.AddParameter("@OrganizerKey", SqlDbType.Int, ParameterDirection.Output)
            getData.AddParameter("@AttendeeStatus", SqlDbType.SmallInt, ParameterDirection.Output)
            getData.AddParameter("@AttendeeComments", SqlDbType.VarChar, ParameterDirection.Output, 500)
            getData.AddParameter("@OrganizerFolderKey", SqlDbType.Int, ParameterDirection.Output)
            getData.ExecNonQuery("spCalendarManagerGetEventRights")

            ' Edit beats view: CanEdit 1 gives 2, otherwise CanView 1 gives 1, otherwise 0. Null
            ' counts as 0 at each step.
            If OverrideNull(getData.GetParameterValue("@CanEdit"), 0) = 1 Then
                response("editLevel") = 2
            Else
                If OverrideNull(getData.GetParameterValue("@CanView"), 0) = 1 Then
                    response("editLevel") = 1
                Else
                    response("editLevel") = 0
                End If
            End If

            response("isPublic") = (OverrideNull(getData.GetParameterValue("@IsPublic"), 0) = 1)
            response("actualFolderName") = OverrideNull(getData.GetParameterValue("@ActualFolderName"))
            response("userCMFolderKey") = OverrideNull(getData.GetParameterValue("@UserCMFolderKey"), 0)
            response("userFolderName") = OverrideNull(getData.GetParameterValue("@UserFolderName"))
            response("attendeeStatus") = OverrideNull(getData.GetParameterValue("@AttendeeStatus"), 0)
            response("attendeeComments") = OverrideNull(getData.GetParameterValue("@AttendeeComments"))
            response("organizerFolderKey") = OverrideNull(getData.GetParameterValue("@OrganizerFolderKey"), 0)
            ' The organizer key is read from the output parameters inside the argument list. That
            ' happens before getOrganizerCalendars clears getData, so this evaluation order is
            ' what keeps the value.
            addTable(getOrganizerCalendars(OverrideNull(getData.GetParameterValue("@OrganizerKey"), 0), calendarKey), "organizerCalendars")
            addTable(getUserCalendars(), "userCalendars")

        End If
        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Finds an event by company, user, folder, subject, start and end, and returns the procedure's
    ''' return value as its key. It returns 0 without querying when initRequest fails. Unlike most
    ''' methods here, it takes company and user from the request, defaulting to 0, not from the
    ''' session.
    ''' </summary>
    Public Function getCalendarKeyFromSubjectDate(ByVal request As ASObject) As Long

        If initRequest(request) = False Then Return 0

        getData.RemoveParameters()
        getData.AddParameter("@CompanyKey", OverrideBlank(parms("companyKey"), 0, ""))
        getData.AddParameter("@UserKey", OverrideBlank(parms("userKey"), 0, ""))
        getData.AddParameter("@CMFolderKey", OverrideBlank(parms("folderKey"), 0, ""))
        getData.AddParameter("@Subject", OverrideBlank(parms("eventSubject"), ""))
        getData.AddParameter("@EventStart", OverrideBlank(parms("eventStart"), ""))
        getData.AddParameter("@EventEnd", OverrideBlank(parms("eventEnd"), ""))
        getData.ExecuteDataView("spCalendarManagerGetEventBySubjectDate")

        Dim calendarKey As Long = getData.ReturnValue
        Return calendarKey

    End Function

    ''' <summary>
    ''' Request wrapper around the private overload of the same name. When includeUserCalendar is
    ''' set, the current user's calendars are added as a second table.
    ''' </summary>
    Public Function getOrganizerCalendars(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        addTable(getOrganizerCalendars(OverrideBlank(parms("organizerKey"), 0, ""), OverrideBlank(parms("calendarKey"), 0, "")), "organizerCalendars")

        If OverrideBlank(parms("includeUserCalendar"), False, "") Then
            addTable(getUserCalendars(), "userCalendars")
        End If

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Request wrapper that returns the current user's calendars as userCalendars.
    ''' </summary>
    Public Function getUserCalendars(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        addTable(getUserCalendars(), "userCalendars")

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Saves an event and everything attached to it. Validation and series handling come first,
    ''' because some paths return early: an edit flagged Following splits the series through a
    ''' nested call, and a time change on a series parent deletes its child rows. The main save
    ''' returns the calendar key. Every later step uses that key: attendees, links, copied links,
    ''' parent attendees, attendee folders, the organizer folder, the sync queue and the reloaded
    ''' tables sent back.
    ''' </summary>
    Public Function updateEvent(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response
        If validateApplicationParm(parms("application")) = False Then Return response

        Dim newCalendarEvent As Boolean = True
        Dim [event] As ASObject = parms("event")
        Dim attendees As System.Array = parms("attendees")
        Dim eventDirty As Boolean = OverrideBlank(parms("eventDirty"), False, "")

        Dim settingNewRecurDate As Boolean = OverrideBlank(parms("settingNewRecurDate"), False, "")
        ' Following arrives as 0/1 and is converted with DBBool. Together with
        ' settingNewRecurDate, it decides whether the series-split branch below runs.
        Dim followingEvent As Boolean = DBBool(OverrideBlank([event]("Following"), 0, ""))

        ' newCalendarEvent is decided from the key the client sent. This happens before
        ' settingNewRecurDate may reset that key to 0 further down, so the reset does not change
        ' this result.
        If OverrideBlank([event]("CalendarKey"), 0, "") = 0 Then newCalendarEvent = True Else newCalendarEvent = False

        'Check for hidden time error that happens while editing
        If OverrideBlank([event]("ReminderAction"), 0, "") <> 4 Then
            ' A reminder time above 20160 returns error -1 at once, before anything is saved. When
            ' ignoreReminderTimeError is set, the value is set to 0 and the save goes on. Example:
            ' ReminderTime 30000 without that flag returns an error.
            If OverrideBlank([event]("ReminderTime"), 0, "") > 20160 Then
                If OverrideBlank(parms("ignoreReminderTimeError"), False, "") Then
                    [event]("ReminderTime") = 0
                Else
                    appendError("Invalid Reminder Time", "-1")
                    Return response
                End If
            End If
        Else
            ' When ReminderAction is 4, the time is set to 0 and never range-checked.
            [event]("ReminderTime") = 0
        End If

        'Check if Attendees need to be copied from the parent
        Dim blCreateParentAttendees As Boolean = False
        ' This is decided before any key reset. An unsaved record (key 0 or below) that has a
        ' parent gets the parent's attendee folders copied after the save.
        If OverrideBlank([event]("CalendarKey"), 0, "") <= 0 And OverrideBlank([event]("ParentKey"), 0, "") > 0 Then blCreateParentAttendees = True

        ' Only the outer call can enter here. Setting settingNewRecurDate lets the nested
        ' updateEvent skip this branch, since the branch needs the flag to be false. At the reset
        ' further down, that nested call then saves the event as a new record. Without an
        ' OldCalendarKey above 0, nothing is split and the save continues normally.
        If followingEvent And Not settingNewRecurDate Then

            Dim oldCalendarKey As Long = OverrideBlank([event]("OldCalendarKey"), 0, "")

            If oldCalendarKey > 0 Then

                parms("settingNewRecurDate") = True
                Dim cm As New CalendarManager
                Dim ro As New RemoteObjectRequest(request)
                Dim resp As ASObject = cm.updateEvent(ro)
                ' A failed nested save stops the split before the old series is touched. The
                ' nested error message is copied into this response through the base appendError.
                If RemoteObjectRequest.responseErrorsExist(resp) Then
                    MyBase.appendError(RemoteObjectRequest.getResponseErrorMessage(resp), "row", "", "")
                    Return response
                End If

                ' With the new record saved, the old series is cleaned up from RecurSaveDate on.
                ' The procedure returns the keys to remove, and cleanupExceptions deletes them one
                ' by one through deleteEvent.
                getData.RemoveParameters()
                getData.AddParameter("@OldCalendarKey", oldCalendarKey)
                getData.AddParameter("@RecurSaveDate", [event]("DBEventStart"))
                getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
                getData.AddParameter("@UserKey", userKey)
                Dim dvCalendarKeys As DataView = getData.ExecuteDataView("spCalendarManagerRecurrenceCleanup")
                If getData.Populated Then
                    cleanupExceptions(dvCalendarKeys, ro)
                End If

                ' The old series is marked for recalculation. Returning here skips the rest of
                ' this method, because the nested call already saved attendees, links and sync
                ' data for the new record.
                setRecalcRequired(oldCalendarKey)

                'Send a response flag that the page should be refreshed
                response("refreshRequired") = True

                Return response

            End If

        End If

        'Check if recurring children need to be cleaned up
        If OverrideNull([event]("DeleteRecurringChildren"), 0) = 1 Then

            ' Removes the exceptions of the old series when asked. A return value other than 1
            ' adds error -2, but the save still continues.
            Dim oldCalendarKey As Long = OverrideBlank([event]("OldCalendarKey"), 0, "")

            If oldCalendarKey > 0 Then

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", oldCalendarKey)
                getData.AddParameter("@UserKey", userKey)
                getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
                getData.ExecNonQuery("sptCalendarDeleteExceptions")

                If getData.ReturnValue <> 1 Then
                    appendError("Unable to cleanup recurring exceptions", "-2")
                End If

            End If

        End If

        'Update recurring settings if parent or original event
        If followingEvent = False And settingNewRecurDate = False Then

            ' This applies only to a plain save of an existing series parent: no parent key, key
            ' above 0 and Recurring 1. When timeChanged is also set, every row whose ParentKey is
            ' this event is deleted through cleanupExceptions, and the client is told to refresh.
            If OverrideBlank([event]("ParentKey"), 0, "") = 0 And OverrideBlank([event]("CalendarKey"), 0, "") > 0 And OverrideBlank([event]("Recurring"), 0, "") = 1 Then

                If OverrideBlank(parms("timeChanged"), False, "") Then

                    ' The key is put into the text; OverrideBlank turns a blank key into 0.
                    Dim SQL As String = "SELECT	CalendarKey FROM tCalendar (nolock) WHERE ParentKey = " & OverrideBlank([event]("CalendarKey"), 0, "")
                    Dim dvCalendarKeys As DataView = getData.ExecuteDataView(CommandType.Text, SQL)
                    If getData.Populated Then

                        Dim ro As New RemoteObjectRequest(request)
                        cleanupExceptions(dvCalendarKeys, ro)

                        response("refreshRequired") = True 'New ID changes require all screens be refreshed visually

                    End If

                End If

            End If

        End If

        ' This method treats key 0 as a new event. In the nested split save, this makes the update
        ' procedure write a separate record instead of updating the old series.
        If settingNewRecurDate Then [event]("CalendarKey") = 0

        ' Most fields default to 0 or blank when absent; ShowTimeAs defaults to 1. Start and end
        ' come from DBEventStart and DBEventEnd through DBDateValue. @CreatedBy is always the
        ' session user, even when an existing event is being edited.
        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", OverrideBlank([event]("CalendarKey"), 0, ""))
        getData.AddParameter("@EventLevel", OverrideBlank([event]("EventLevel"), 0, ""))
        getData.AddParameter("@Subject", OverrideBlank([event]("Subject")))
        getData.AddParameter("@Description", OverrideBlank([event]("Description")))
        getData.AddParameter("@Location", OverrideBlank([event]("Location")))
        getData.AddParameter("@EventStart", DBDateValue([event]("DBEventStart"), False))
        getData.AddParameter("@EventEnd", DBDateValue([event]("DBEventEnd"), False))
        getData.AddParameter("@ProjectKey", OverrideBlank([event]("ProjectKey"), 0, ""))
        getData.AddParameter("@CompanyKey", OverrideBlank([event]("CompanyKey"), 0, ""))
        getData.AddParameter("@ShowTimeAs", OverrideBlank([event]("ShowTimeAs"), 1, ""))
        getData.AddParameter("@Visibility", OverrideBlank([event]("Visibility"), 0, ""))
        getData.AddParameter("@Recurring", OverrideBlank([event]("Recurring"), 0, ""))
        getData.AddParameter("@RecurringEndType", OverrideBlank([event]("RecurringEndType")))
        getData.AddParameter("@RecurringCount", OverrideBlank([event]("RecurringCount"), 0, ""))
        getData.AddParameter("@RecurringEndDate", DBDateValue([event]("RecurringEndDate"), False))
        getData.AddParameter("@ReminderTime", OverrideBlank([event]("ReminderTime"), 0, ""))
        getData.AddParameter("@ContactCompanyKey", OverrideBlank([event]("ContactCompanyKey"), 0, ""))
        getData.AddParameter("@ContactUserKey", OverrideBlank([event]("ContactUserKey"), 0, ""))
        getData.AddParameter("@ContactLeadKey", OverrideBlank([event]("ContactLeadKey"), 0, ""))
        getData.AddParameter("@CalendarTypeKey", OverrideBlank([event]("CalendarTypeKey"), 0, ""))
        getData.AddParameter("@OrganizerKey", OverrideBlank([event]("OrganizerKey"), 0, ""))
        getData.AddParameter("@AllDayEvent", OverrideBlank([event]("AllDayEvent"), 0, ""))
        getData.AddParameter("@BlockOutOnSchedule", OverrideBlank([event]("BlockOutOnSchedule"), 0, ""))
        getData.AddParameter("@Freq", OverrideBlank([event]("Freq")))
        getData.AddParameter("@Interval", OverrideBlank([event]("Interval"), 0, ""))
        getData.AddParameter("@BySetPos", OverrideBlank([event]("BySetPos"), 0, ""))
        getData.AddParameter("@ByMonthDay", OverrideBlank([event]("ByMonthDay"), 0, ""))
        getData.AddParameter("@ByMonth", OverrideBlank([event]("ByMonth"), 0, ""))
        getData.AddParameter("@Su", OverrideBlank([event]("Su"), 0, ""))
        getData.AddParameter("@Mo", OverrideBlank([event]("Mo"), 0, ""))
        getData.AddParameter("@Tu", OverrideBlank([event]("Tu"), 0, ""))
        getData.AddParameter("@We", OverrideBlank([event]("We"), 0, ""))
        getData.AddParameter("@Th", OverrideBlank([event]("Th"), 0, ""))
        getData.AddParameter("@Fr", OverrideBlank([event]("Fr"), 0, ""))
        getData.AddParameter("@Sa", OverrideBlank([event]("Sa"), 0, ""))
        getData.AddParameter("@Private", OverrideBlank([event]("Private"), 0, ""))
        getData.AddParameter("@ParentKey", OverrideBlank([event]("ParentKey"), 0, ""))
        getData.AddParameter("@OriginalStart", DBDateValue([event]("OriginalStart"), False))
        getData.AddParameter("@OriginalEnd", DBDateValue([event]("OriginalEnd"), False))
        getData.AddParameter("@Deleted", OverrideBlank([event]("Deleted"), 0, ""))
        getData.AddParameter("@CreatedBy", userKey)
        getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
        getData.AddParameter("@UID", DBValue(OverrideBlank(parms("UID"))))
        getData.AddParameter("@TaskKey", DBValue(OverrideBlank([event]("TaskKey"), 0, "")))
        ' TypeColor is an output parameter. It is read right after the call, together with the
        ' return value, before getData is reused.
        getData.AddParameter("@TypeColor", SqlDbType.VarChar, ParameterDirection.Output, 50)

        getData.AddParameter("@ReportOptions", DBValue(OverrideBlank([event]("ReportOptions"))))
        getData.AddParameter("@DaysToKeep", DBValue(OverrideBlank([event]("DaysToKeep"), 0, "")))
        getData.AddParameter("@ExportType", DBValue(OverrideBlank([event]("ExportType"), 0, "")))

        getData.ExecNonQuery("spCalendarManagerUpdate")

        ' The procedure's return value is the saved event's key. Every step below depends on it,
        ' so it is read at once.
        Dim calendarKey As Long = getData.ReturnValue

        response("calendarKey") = calendarKey
        response("typeColor") = OverrideNull(getData.GetParameterValue("@TypeColor"))

        ' Attendee rows are written before the attendee-folder, organizer-folder and sync steps
        ' below, all of which work on this event's attendee rows.
        updateAttendees(calendarKey, attendees, eventDirty)

        updateLinks(calendarKey)

        ' A copied event also gets the links of its source event, which is named by
        ' EventCopyOriginalCalendarID.
        If OverrideNull([event]("EventCopy"), False) = True Then

            getData.RemoveParameters()
            getData.AddParameter("@OriginalCalendarKey", OverrideNull([event]("EventCopyOriginalCalendarID"), 0))
            getData.AddParameter("@NewCalendarKey", calendarKey)
            getData.ExecNonQuery("sptCalendarLinkCopy")

        End If

        If blCreateParentAttendees Then

            getData.RemoveParameters()
            getData.AddParameter("@CalendarKey", calendarKey)
            getData.ExecNonQuery("spCalendarManagerCopyAttendeeFoldersFromParent")

        End If

        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@CMFolderKey", OverrideBlank([event]("ActualFolderKey"), 0, ""))
        getData.AddParameter("@UserFolderKey", OverrideBlank([event]("UserFolderKey"), 0, ""))
        getData.AddParameter("@LoggedUserKey", userkey)
        ' @FolderChanged is sent only when ActualFolderKey differs from OriginalCMFolderKey.
        ' Otherwise the procedure's default applies.
        If OverrideBlank([event]("ActualFolderKey"), 0, "") <> OverrideBlank([event]("OriginalCMFolderKey"), 0, "") Then
            getData.AddParameter("@FolderChanged", 1)
        End If
        getData.ExecNonQuery("spCalendarManagerUpdateAttendeeFolders")

        ' Sets the organizer's folder directly on this event's Organizer row. An
        ' OrganizerFolderKey of 0 becomes SQL NULL. Example: key 0 gives SET CMFolderKey = NULL,
        ' and key 17 gives SET CMFolderKey = 17.
        If OverrideBlank(parms("setOrganizerCalendar"), False, "") Then
            Dim organizerFolderKey = OverrideBlank([event]("OrganizerFolderKey"), 0, "").ToString
            If organizerFolderKey = "0" Then organizerFolderKey = "NULL"
            Dim SQL As String = "UPDATE tCalendarAttendee SET CMFolderKey = " & organizerFolderKey & " WHERE CalendarKey = " & calendarKey & " AND Entity = 'Organizer'"
            getData.ExecNonQuery(CommandType.Text, SQL, False)
        End If

        ' Sync rows are queued only for the application names that googleUpdateRequired accepts.
        If googleUpdateRequired(parms) Then updateSync(calendarKey, attendees)

        ' The fresh folder rows, the attendees and newCalendarEvent are returned so the client can
        ' redraw without another request.
        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        addTable(getData.ExecuteDataTable("spCalendarManagerGetEventFolders"))

        addTable(getEventAttendees(calendarKey), "attendees")

        response("newCalendarEvent") = newCalendarEvent

        setRecalcRequired(calendarKey)

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Marks the event for recalculation within the session company. Saves call it, series splits
    ''' call it for the old series, and deletes call it before the delete runs.
    ''' </summary>
    Private Sub setRecalcRequired(calendarKey As Object)
        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@CompanyKey", companyKey)
        getData.ExecNonQuery("spCalendarManagerSetRecalcRequired")
    End Sub

    ''' <summary>
    ''' Queues the event for sync, then its attendee rows: all organizers first, then attendees,
    ''' which also carry their folder key. Other entities such as groups and resources are not
    ''' queued. The loop counters are Int16, which bounds the array at 32767 entries.
    ''' </summary>
    Private Sub updateSync(calendarKey As Long, ByVal attendees As System.Array)

        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.ExecNonQuery("sptSyncCalendarInsert")

        ' With no attendee array, only the event row is queued.
        If attendees Is Nothing Then Exit Sub

        For X As Int16 = 0 To attendees.Length - 1
            If attendees(X)("Entity") = "Organizer" Then
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@EntityKey", attendees(X)("EntityKey"))
                getData.AddParameter("@Entity", attendees(X)("Entity"))
                getData.AddParameter("@Status", attendees(X)("Status"))
                getData.ExecNonQuery("sptSyncCalendarAttendeeInsert")
            End If
        Next

        For X As Int16 = 0 To attendees.Length - 1
            If attendees(X)("Entity") = "Attendee" Then
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@EntityKey", attendees(X)("EntityKey"))
                getData.AddParameter("@Entity", attendees(X)("Entity"))
                getData.AddParameter("@Status", attendees(X)("Status"))
                getData.AddParameter("@CMFolderKey", attendees(X)("CMFolderKey"))
                getData.ExecNonQuery("sptSyncCalendarAttendeeInsert")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Deletes each event key in the view by calling deleteEvent on a separate CalendarManager. One
    ''' request object is reused, with its parameters cleared and refilled for each row. noEmail
    ''' stops deleteEvent from mailing attendees. The application name gets a suffix, which changes
    ''' how googleUpdateRequired sees these deletes. Errors are collected and the loop goes on.
    ''' </summary>
    Private Sub cleanupExceptions(ByVal dvCalendarKeys As DataView, ByVal ro As RemoteObjectRequest)

        Dim cm As New CalendarManager
        Dim resp As ASObject
        Dim calendarKey As Long
        Dim application As String = OverrideBlank(parms("application")) & "-cleanupOldModified"

        For Each rw As DataRowView In dvCalendarKeys
            calendarKey = OverrideNull(rw("CalendarKey"), 0)
            With ro
                .clearParams()
                .addParam("application", application)
                .addParam("calendarKey", calendarKey)
                .addParam("noEmail", True)
            End With
            resp = cm.deleteEvent(ro)
            If RemoteObjectRequest.responseErrorsExist(resp) Then
                MyBase.appendError(RemoteObjectRequest.getResponseErrorMessage(resp), "row", "", "")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rewrites only the recurrence fields of an event for the session user. It then clears
    ''' NoticeSent on all of the event's attendee rows. As a result, the next ordinary sendEmail,
    ''' which picks rows whose NoticeSent is 0 or null, mails every attendee again.
    ''' </summary>
    Public Function updateRecurrence(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response
        If validateApplicationParm(parms("application")) = False Then Return response

        Dim recur As ASObject = parms("recur")
        Dim calendarKey As Long = OverrideBlank(recur("CalendarKey"), 0, "")
        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@UserKey", userKey)
        getData.AddParameter("@Recurring", OverrideBlank(recur("Recurring"), 0, ""))
        getData.AddParameter("@RecurringEndType", OverrideBlank(recur("RecurringEndType")))
        getData.AddParameter("@RecurringCount", OverrideBlank(recur("RecurringCount"), 0, ""))
        getData.AddParameter("@RecurringEndDate", DBDateValue(recur("RecurringEndDate"), False))
        getData.AddParameter("@Freq", OverrideBlank(recur("Freq")))
        getData.AddParameter("@Interval", OverrideBlank(recur("Interval"), 0, ""))
        getData.AddParameter("@BySetPos", OverrideBlank(recur("BySetPos"), 0, ""))
        getData.AddParameter("@ByMonthDay", OverrideBlank(recur("ByMonthDay"), 0, ""))
        getData.AddParameter("@ByMonth", OverrideBlank(recur("ByMonth"), 0, ""))
        getData.AddParameter("@Su", OverrideBlank(recur("Su"), 0, ""))
        getData.AddParameter("@Mo", OverrideBlank(recur("Mo"), 0, ""))
        getData.AddParameter("@Tu", OverrideBlank(recur("Tu"), 0, ""))
        getData.AddParameter("@We", OverrideBlank(recur("We"), 0, ""))
        getData.AddParameter("@Th", OverrideBlank(recur("Th"), 0, ""))
        getData.AddParameter("@Fr", OverrideBlank(recur("Fr"), 0, ""))
        getData.AddParameter("@Sa", OverrideBlank(recur("Sa"), 0, ""))
        getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
        getData.ExecNonQuery("spCalendarManagerUpdateRecurrence")

        Dim SQL As String = "Update tCalendarAttendee Set NoticeSent = NULL Where CalendarKey = " & calendarKey
        getData.ExecNonQuery(CommandType.Text, SQL, False)

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Returns the attendees of calendarKey (0 when absent) in a table with the default name.
    ''' </summary>
    Public Function getAttendees(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        addTable(getEventAttendees(OverrideBlank(parms("calendarKey"), 0, "")))

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Deletes an event in one of two ways. For an event flagged Following, the series is cleaned
    ''' up from RecurSaveDate on: each returned key is deleted through a nested deleteEvent without
    ''' email, the old series is queued for sync, and setResponse builds the reply. Otherwise
    ''' attendees are mailed first, the delete is queued for sync, recalculation is flagged, and
    ''' then the record or the occurrence is deleted.
    ''' </summary>
    Public Function deleteEvent(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response
        If validateApplicationParm(parms("application")) = False Then Return response

        Dim calendarKey As Long = OverrideBlank(parms("calendarKey"), 0, "")
        Dim deleteRecurring As Boolean = OverrideBlank(parms("deleteRecurring"), False, "")

        Dim followingEvent As Boolean = False
        Dim [event] As ASObject = parms("event")
        ' The event object is optional. Without it, Following stays False and the plain delete
        ' path runs.
        If Not [event] Is Nothing Then followingEvent = DBBool(OverrideBlank([event]("Following"), 0, ""))

        If followingEvent Then

            Dim oldCalendarKey As Long = OverrideBlank([event]("OldCalendarKey"), 0, "")

            getData.RemoveParameters()
            getData.AddParameter("@OldCalendarKey", oldCalendarKey)
            getData.AddParameter("@RecurSaveDate", [event]("DBEventStart"))
            getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
            getData.AddParameter("@UserKey", userKey)
            Dim dvCalendarKeys As DataView = getData.ExecuteDataView("spCalendarManagerRecurrenceCleanup")

            If getData.Populated Then
                ' Compared as a whole lowercased name, this suffixed name is not in
                ' googleUpdateRequired's exact list. So these nested deletes queue sync rows only
                ' when the base name carries the accepted prefix.
                Dim application As String = OverrideBlank(parms("application")) & "-cleanupOldModifiedFromDelete"
                Dim cm As New CalendarManager
                Dim ro As New RemoteObjectRequest(request)
                Dim resp As ASObject
                Dim calKey As Long
                For Each rw As DataRowView In dvCalendarKeys
                    calKey = OverrideNull(rw("CalendarKey"), 0)
                    With ro
                        .clearParams()
                        .addParam("application", application)
                        .addParam("calendarKey", calKey)
                        .addParam("noEmail", True)
                    End With
                    resp = cm.deleteEvent(ro)
                    If RemoteObjectRequest.responseErrorsExist(resp) Then
                        MyBase.appendError(RemoteObjectRequest.getResponseErrorMessage(resp), "row", "", "")
                    End If
                Next
            End If

            If googleUpdateRequired(parms) Then
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", oldCalendarKey)
                getData.ExecNonQuery("sptSyncCalendarInsert")
            End If

            Return setResponse()

        Else

            'Make sure that the email is sent before the record is deleted so attendees can be gotten and response ID information is not lost
            If Not OverrideBlank(parms("noEmail"), False, "") Then
                ' Sent as a cancellation, so only attendees already notified (NoticeSent 1) get
                ' it, and only while their rows still exist.
                sendEmail(parms("event"), True)
            End If

            If googleUpdateRequired(parms) Then
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@Action", "D")
                getData.ExecNonQuery("sptSyncCalendarInsert")
            End If

            ' Recalculation is flagged before the delete runs, while the record still exists.
            setRecalcRequired(calendarKey)

            ' deleteRecurring picks the occurrence procedure instead of the whole-record delete.
            ' Both get the same key, user and application.
            If deleteRecurring Then

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@UserKey", userKey)
                getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
                getData.ExecNonQuery("sptCalendarDeleteOccurence")

            Else

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@UserKey", userKey)
                getData.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
                getData.ExecNonQuery("sptCalendarDelete")

            End If

            'Delete attachments on successful delete of a tCalendar (or task) record
            If getData.ErrorCount = 0 Then
                ' A return value of -1 means the delete was refused, and it adds error -3. Other
                ' negative values add nothing. Zero or more also deletes the event's attachments.
                ' None of this runs if getData already logged errors.
                If getData.ReturnValue < 0 Then
                    If getData.ReturnValue = -1 Then
                        appendError("This value could not be deleted", "-3")
                    End If
                Else
                    Dim SystemFunctions As New Functions
                    SystemFunctions.DeleteAttachments("Calendar", calendarKey, companyKey, userKey)
                End If
            End If

            setEndTime()
            Return response

        End If

    End Function

    ''' <summary>
    ''' Mails an event's attendees on request. When sendToList is given, it is reduced to its
    ''' UserKey values and becomes the exact recipient list. Otherwise sendEmail picks recipients
    ''' from the attendee rows, and sendToAll widens that choice beyond those not yet notified.
    ''' </summary>
    Public Function sendNotifications(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        Dim newCalendarEvent As Boolean = OverrideBlank(parms("newCalendarEvent"), False, "")

        If parms("sendToList") IsNot Nothing Then

            Dim aryList As Array = parms("sendToList")
            Dim aryIDList(aryList.Length - 1) As String

            For X As Integer = 0 To aryList.Length - 1
                aryIDList(X) = aryList(X)("UserKey")
            Next

            sendEmail(parms("event"), False, OverrideBlank(parms("sendToAll"), False, ""), aryIDList, newCalendarEvent)

        Else
            sendEmail(parms("event"), False, OverrideBlank(parms("sendToAll"), False, ""), Nothing, newCalendarEvent)
        End If

        ' Returns the attendee rows again after sendEmail has marked them NoticeSent.
        If OverrideBlank(parms("reloadAttendees"), False, "") Then
            addTable(getEventAttendees(OverrideBlank(parms("event")("CalendarKey"), 0, "")), "attendees")
        End If

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Records a status and comments for a user on an event, defaulting to the session user. It
    ''' queues the change for sync when the application allows, mails the organizer, and then runs
    ''' sync processing before returning.
    ''' </summary>
    Public Function updateAttendance(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        Dim [event] As ASObject = parms("event")
        Dim calendarKey As Long = OverrideBlank([event]("CalendarKey"), 0, "")
        Dim status As Int16 = OverrideBlank(parms("status"), 0, "")
        Dim comments As String = OverrideBlank(parms("comments"))
        Dim asUserKey As Long = OverrideBlank(parms("asUserKey"), userKey, "")

        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@UserKey", asUserKey)
        getData.AddParameter("@Comments", comments)
        getData.AddParameter("@Status", status)
        getData.ExecNonQuery("sptCalendarUpdateAttendeeStatus")

        If googleUpdateRequired(parms) Then
            getData.RemoveParameters()
            getData.AddParameter("@CalendarKey", calendarKey)
            getData.ExecNonQuery("sptSyncCalendarInsert")
            getData.RemoveParameters()
            getData.AddParameter("@CalendarKey", calendarKey)
            getData.AddParameter("@EntityKey", asUserKey)
            getData.AddParameter("@Entity", "Attendee")
            getData.AddParameter("@Status", [event]("AttendeeStatus"))
            getData.AddParameter("@AttendanceUpdate", 1)
            getData.ExecNonQuery("sptSyncCalendarAttendeeInsert")
        End If

        ' Mails the organizer, with wording chosen by status; see sendAttendanceEmail.
        sendAttendanceEmail([event], status, comments)

        setEndTime()

        ' A new request holding only the company and user keys drives sync processing
        ' synchronously, before the response is returned.
        Dim x As Sync.SyncManager = New Sync.SyncManager
        x.processSync(New RemoteObjectRequest(companyKey, userKey))

        Return response

    End Function

    ''' <summary>
    ''' Moves an activity's date and times, then returns its updated detail from the first table the
    ''' detail procedure produces.
    ''' </summary>
    Public Function updateActivity(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        getData.RemoveParameters()
        getData.AddParameter("@ActivityKey", OverrideBlank(parms("activityKey"), 0, ""))
        getData.AddParameter("@UserKey", userKey)
        getData.AddParameter("@ActivityDate", DBDateValue(parms("activityDate"), False))
        getData.AddParameter("@StartTime", DBDateValue(parms("startTime"), False))
        getData.AddParameter("@EndTime", DBDateValue(parms("endTime"), False))
        getData.ExecNonQuery("spCalendarManagerUpdateActivity")

        getData.RemoveParameters()
        getData.AddParameter("@ActivityKey", OverrideBlank(parms("activityKey"), 0, ""))
        Dim ds As DataSet = getData.ExecuteDataset("sptActivityGetDetail")
        addTable(ds.Tables(0))

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Saves a time entry, or a copy of it when copy is set, and returns the entry reloaded.
    ''' </summary>
    Public Function updateTime(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response
        Dim timeKey As Guid = cGUID(OverrideBlank(parms("timeKey")))

        getData.RemoveParameters()
        getData.AddParameter("@TimeKey", SqlDbType.UniqueIdentifier, timeKey)
        getData.AddParameter("@WorkDate", DBDateValue(parms("workDate"), True))
        getData.AddParameter("@StartTime", DBDateValue(parms("startTime"), False))
        getData.AddParameter("@EndTime", DBDateValue(parms("endTime"), False))
        getData.AddParameter("@UserKey", userKey)
        getData.AddParameter("@SetVerified", DBBoolValue(OverrideBlank(parms("setVerified"), False, "")))
        getData.AddParameter("@Copy", DBBoolValue(OverrideBlank(parms("copy"), False, "")))
        getData.ExecNonQuery("spCalendarManagerUpdateTime")

        ' A negative return value adds error -4. The entry is still reloaded and sent back
        ' afterwards.
        If getData.ReturnValue < 0 Then appendError("A submitted or approved timesheet already exists for this date and your time sheet options don't allow overlapping.", "-4")

        getData.RemoveParameters()
        getData.AddParameter("@TimeKey", SqlDbType.UniqueIdentifier, timeKey)
        Dim ds As DataSet = getData.ExecuteDataset("spCalendarManagerGetTime")
        addTable(ds.Tables(0))

        Return setResponse()

    End Function

    ''' <summary>
    ''' Only a positive CMFolderKey does anything. It becomes the user's default folder and is
    ''' marked for inclusion in sync. userKey defaults to the session user. With key 0 or no key,
    ''' the response comes back unchanged.
    ''' </summary>
    Public Function updateDefaultCalendar(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        If OverrideBlank(parms("CMFolderKey"), 0, "") > 0 Then
            Dim SQL As String = "UPDATE tUser SET DefaultCMFolderKey = " & OverrideBlank(parms("CMFolderKey"), 0, "").ToString & " WHERE UserKey = " & OverrideBlank(parms("userKey"), userKey, "").ToString
            getData.RemoveParameters()
            getData.ExecNonQuery(CommandType.Text, SQL, False)

            getData.RemoveParameters()
            getData.AddParameter("@CMFolderKey", parms("CMFolderKey"))
            getData.AddParameter("@UserKey", OverrideBlank(parms("userKey"), userKey, ""))
            getData.AddParameter("@IncludeInSync", 1)
            getData.ExecNonQuery("sptCMFolderIncludeInSyncUpdate")
        End If

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Lists the users of the selected distribution groups who are not already the organizer or an
    ''' attendee of the event.
    ''' </summary>
    Public Function getDistributionGroupUsers(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        Dim currentList As String = ""
        Dim organizerAndAttendeeList As Array = parms("currentList")
        Dim groupList As Array = parms("selectedGroups")

        'Current users so they are not listed more than once
        If Not organizerAndAttendeeList Is Nothing AndAlso organizerAndAttendeeList.Length > 0 Then
            ' Only Organizer and Attendee entries are excluded; group and resource entries are
            ' ignored. Example: Organizer 12 and Attendee 30 give currentList 12,30.
            Dim aryX As New ArrayList
            Dim strEntity As String
            For X As Int32 = 0 To organizerAndAttendeeList.Length - 1
                strEntity = OverrideBlank(organizerAndAttendeeList(X)("Entity"))
                If strEntity = "Organizer" Or strEntity = "Attendee" Then
                    aryX.Add(OverrideBlank(organizerAndAttendeeList(X)("EntityKey"), 0, "").ToString)
                End If
            Next
            Dim strX As String() = aryX.ToArray(GetType(System.String))
            currentList = Join(strX, ",")
        End If

        ' Blank group keys become 0. Example: groups 4 and 7 with currentList 12,30 select users
        ' from groups IN (4,7) AND NOT IN (12,30). DISTINCT returns each user once, in name order.
        ' With no groups selected, no table is added.
        If Not groupList Is Nothing AndAlso groupList.Length > 0 Then
            Dim ary As New ArrayList
            For X As Int32 = 0 To groupList.Length - 1
                ary.Add(OverrideBlank(groupList(X)("DistributionGroupKey"), 0, "").ToString)
            Next
            Dim str As String() = ary.ToArray(GetType(System.String))
            Dim groupKeys As String = Join(str, ",")
            If groupKeys.Length > 0 Then
                Dim SQL As String = "SELECT DISTINCT u.UserKey, u.UserName, u.Phone1, u.Email"
                SQL = SQL & " FROM tDistributionGroupUser dgu (nolock)"
                SQL = SQL & " INNER JOIN tDistributionGroup dg (nolock) ON dgu.DistributionGroupKey = dg.DistributionGroupKey"
                SQL = SQL & " INNER JOIN vUserName u (nolock) ON dgu.UserKey = u.UserKey"
                SQL = SQL & " WHERE dgu.DistributionGroupKey IN (" & groupKeys & ")"

                If currentList.Length > 0 Then
                    SQL = SQL & " AND u.UserKey NOT IN (" & currentList & ")"
                End If

                SQL = SQL & " ORDER BY u.UserName"

                getData.RemoveParameters()
                addTable(getData.ExecuteDataTable(CommandType.Text, SQL))
            End If
        End If

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Reports overlaps for the event's attendees and resources as a warning. Nothing is saved.
    ''' </summary>
    Public Function checkForConflicts(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response

        Dim [event] As ASObject = parms("event")

        getAttendeeConflicts(OverrideBlank([event]("CalendarKey"), 0, ""), [event])

        setEndTime()
        Return response

    End Function

    ''' <summary>
    ''' Rebuilds the event from its stored row and sends the cancellation form of the notice. When
    ''' no row is found, the event object stays empty and sendEmail runs with calendar key 0.
    ''' </summary>
    Public Sub sendNotificationsByCalendarKey(calendarKey As Long)

        Dim eventDetail As New ASObject
        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        Dim dt As DataTable = getData.ExecuteDataTable("spCalendarManagerGetEvent")
        If getData.Populated Then
            ' Every column of the first row is copied under its own name, so sendEmail finds keys
            ' such as Subject and DBEventStart.
            For Each col As DataColumn In dt.Columns
                eventDetail(col.ColumnName) = OverrideNull(dt.Rows(0)(col.ColumnName))
            Next
        End If
        sendEmail(eventDetail, True)

    End Sub

    ''' <summary>
    ''' Mails the organizer about one user's response. The body is HTML with an [!EVENTTIME!]
    ''' placeholder, which is replaced once the time zone is known. The mail is sent only when the
    ''' organizer's user row exists and its address passes ValidateEMail. The sender is the session
    ''' user's email, or the system address when that is blank.
    ''' </summary>
    Public Sub sendAttendanceEmail(ByVal eventDetail As ASObject, ByVal status As Int16, ByVal comments As String)

        Dim oSession As New DBSession : oSession.Load("user", userKey)
        Dim oSmtp As New SMTP(oSession)
        Dim body As String

        Dim sEventSubject As String = OverrideBlank(eventDetail("Subject"))
        Dim sEventLocation As String = OverrideBlank(eventDetail("Location"))
        Dim nAllDayEvent As Integer = OverrideBlank(eventDetail("AllDayEvent"), 0, "")
        Dim sEventCompanyName As String = OverrideBlank(eventDetail("CompanyName"))
        Dim lOrganizerKey As Long = OverrideBlank(eventDetail("OrganizerKey"), 0, "")

        body = "<body><style>body{FONT: 10pt Verdana, Geneva, Arial, Helvetica, sans-serif}</style>"

        ' Status 3 reads as declined, 1 as unsure and 2 as accepted. Any other value adds no
        ' sentence, so the mail starts with the comments or the details.
        Select Case status
            Case 3
                body = body & oSession.UserName & " has declined your meeting invitation. "
                body = body & "<br>"
            Case 1
                body = body & oSession.UserName & " is not sure if they can attend this meeting. "
                body = body & "<br>"
            Case 2
                body = body & oSession.UserName & " has accepted your meeting invitation. "
                body = body & "<br>"
        End Select

        ' Comments are converted with ToHTML; subject, location and description are inserted as
        ' they are.
        If OverrideBlank(comments).Length > 0 Then
            body = body & ToHTML(comments) & "<br><br>"
        End If

        body = body & "<b>Meeting Details</b><br>"

        body = body & "<b>Subject:</b>  " & sEventSubject & "<br>"

        'Location
        If Len(sEventLocation) > 0 Then
            body = body & "<b>Location: </b> " & sEventLocation & "<br>"
        End If

        'Description
        Dim sEventDescription As String = OverrideBlank(eventDetail("Description"))
        If Len(sEventDescription) > 0 Then
            body = body & "<b>Description: </b> " & sEventDescription & "<br>"
        End If

        body = body & "[!EVENTTIME!]"

        'Company
        If Len(sEventCompanyName) > 1 Then
            body = body & "<b>Contact Information:</b><br>"
            body = body & "Company: " & sEventCompanyName & "<BR>"
            Dim sEventContactName As String
            If Len(sEventContactName) > 0 Then
                body = body & "Contact: " & sEventContactName & "<BR>"
            End If
            Dim sContactAddress As String
            If Len(sContactAddress) > 0 Then
                body = body & sContactAddress
            End If
        End If

        body = body & "</body>"

        Dim sEmail As String
        Dim nEventTimeZoneIndex As Integer, dtEventStartDate, dtEventEndDate As DateTime
        Dim sStartTime, sEndTime As String

        Dim SysCulture As New System.Globalization.CultureInfo(oSession.Culture)
        Dim oFunctions As New Functions
        Dim drUser As DataRow = oFunctions.GetUserRow(lOrganizerKey)

        If Not drUser Is Nothing Then

            sEmail = OverrideNull(drUser("Email"))
            If ValidateEMail(sEmail) Then

                With oSmtp

                    .From = OverrideBlank(oSession.UserEmail, oSession.SystemEmail("system@calendar.example"))
                    .Recipients.Clear()
                    .AddTo(sEmail)

                    ' The time zone falls back from the event's TimeZoneIndex to the
                    ' SystemTimeZoneIndex setting, and then to 35. Both ends are converted into
                    ' that zone.
                    nEventTimeZoneIndex = OverrideNull(OverrideBlank(eventDetail("TimeZoneIndex")), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""))
                    dtEventStartDate = ToLocalTime(OverrideBlank(eventDetail("DBEventStart")), nEventTimeZoneIndex, OverrideBlank(eventDetail("TimeZoneIndex"), nEventTimeZoneIndex, ""))
                    dtEventEndDate = ToLocalTime(OverrideBlank(eventDetail("DBEventEnd")), nEventTimeZoneIndex, OverrideBlank(eventDetail("TimeZoneIndex"), nEventTimeZoneIndex, ""))
                    ' All-day events show dates only, in the culture's long date pattern. Other
                    ' events show the full date and time plus the zone name. The subject reuses
                    ' sStartTime, so it follows the same format.
                    If nAllDayEvent = 1 Then
                        sStartTime = Format(dtEventStartDate, SysCulture.DateTimeFormat.LongDatePattern)
                        sEndTime = Format(dtEventEndDate, SysCulture.DateTimeFormat.LongDatePattern)
                        body = Replace(body, "[!EVENTTIME!]", "<b>Date: </b> " & sStartTime & " to " & sEndTime & "<br>")
                    Else
                        sStartTime = Format(dtEventStartDate, SysCulture.DateTimeFormat.FullDateTimePattern) & " " & TimeZoneName(nEventTimeZoneIndex)
                        sEndTime = Format(dtEventEndDate, SysCulture.DateTimeFormat.FullDateTimePattern) & " " & TimeZoneName(nEventTimeZoneIndex)
                        body = Replace(body, "[!EVENTTIME!]", "<b>Start Date/Time: </b> " & sStartTime & "<br><b>End Date/Time: </b> " & sEndTime & "<br>")
                    End If

                    .SetHTMLBody(body)

                    .Subject = "Calendar Event Update: " & sEventSubject & " " & sStartTime

                    .SendMail()

                End With

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the key of the first event with this UID, or 0 when there is none.
    ''' </summary>
    Public Function getCalendarKeyByUID(UID As String) As Long

        getData.RemoveParameters()
        getData.AddParameter("@UID", UID)
        Dim rw As DataRow = getData.ExecuteDataRow("sptCalendarGetByUID")
        If getData.Populated Then
            Return OverrideNull(rw("CalendarKey"), 0)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns every event with this UID under a parent, optionally limited to one folder.
    ''' CMFolderKey defaults to -1 and is passed through DBValue with -1 as its second argument.
    ''' When nothing matches, it returns Nothing rather than an empty view, so callers must check
    ''' for it.
    ''' </summary>
    Public Function getCalendarKeysByUIDAndParentKey(UID As String, parentKey As Long, Optional CMFolderKey As Long = -1) As DataView

        getData.RemoveParameters()
        getData.AddParameter("@UID", UID)
        getData.AddParameter("@ParentKey", parentKey)
        getData.AddParameter("@CMFolderKey", DBValue(CMFolderKey, -1))
        Dim dv As DataView = getData.ExecuteDataView("sptCalendarGetByUID")
        If getData.Populated Then
            Return dv
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The same lookup as getCalendarKeyByUID, but for activities; returns 0 when none is found.
    ''' </summary>
    Public Function getActivityKeyByUID(UID As String) As Long

        getData.RemoveParameters()
        getData.AddParameter("@UID", UID)
        Dim rw As DataRow = getData.ExecuteDataRow("sptActivityGetByUID")
        If getData.Populated Then
            Return OverrideNull(rw("ActivityKey"), 0)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Finds the child of a series whose OriginalStart matches the given date. Returns Nothing when
    ''' there is none.
    ''' </summary>
    Public Function getCalendarByParentOriginalStart(parentKey As Long, originalStart As Date) As DataRow

        getData.RemoveParameters()
        getData.AddParameter("@ParentKey", parentKey)
        getData.AddParameter("@OriginalStart", DBDateValue(originalStart, False))
        Dim dr As DataRow = getData.ExecuteDataRow("spCalendarManagerGetEventByParentOriginalStart")
        If getData.Populated Then
            Return dr
        Else
            Return Nothing
        End If

    End Function

#Region "Private Functions"

    ''' <summary>
    ''' Decides whether changes are queued for sync by comparing the request's application name in
    ''' lower case. It matches a fixed list of exact names, plus any name that starts with the
    ''' listed prefix. A suffixed cleanup name matches only when its exact lowercased form is in the
    ''' list, or when it starts with the prefix.
    ''' </summary>
    Private Function googleUpdateRequired(parms As ASObject) As Boolean

        If OverrideBlank(parms("application")).ToString.ToLower = "wmjcalendarmanager" Or _
            OverrideBlank(parms("application")).ToString.ToLower = "wjmobile-calendar.aspx.vb" Or _
            OverrideBlank(parms("application")).ToString.ToLower = "wmjcalendarmanager-cleanupoldmodified" Or _
            OverrideBlank(parms("application")).ToString.ToLower = "icsimport" Or _
            OverrideBlank(parms("application")).ToString.ToLower = "wjapp" Or _
            OverrideBlank(parms("application")).ToString.ToLower.StartsWith("wjapp_") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the attendee rows of an event within the session company. getEvent, updateEvent,
    ''' getAttendees and sendNotifications all use it.
    ''' </summary>
    Private Function getEventAttendees(ByVal calendarKey As Long) As DataTable

        getData.RemoveParameters()
        getData.AddParameter("@CompanyKey", companyKey)
        getData.AddParameter("@CalendarKey", calendarKey)
        Return getData.ExecuteDataTable("spCalendarManagerGetEventAttendees")

    End Function

    ''' <summary>
    ''' Writes the attendee array in four passes by entity: organizers, then groups, attendees and
    ''' resources. Each row goes through sptCalendarAttendeeInsert. Each pass collects its keys, and
    ''' sptCalendarAttendeeInsertCleanup then receives the list for Group, Attendee and Resource.
    ''' Finally NoticeSent is set or cleared per key, which controls whom the next sendEmail mails.
    ''' </summary>
    Private Sub updateAttendees(ByVal calendarKey As Long, ByVal attendees As System.Array, ByVal eventDirty As Boolean)

        ' Every key list starts with 0, so it is never empty and the cleanup call always gets at
        ' least one key. Example: with no resources, the Resource cleanup receives just 0.
        Dim sOrganizers As String = "0"
        Dim sResources As String = "0"
        Dim sGroups As String = "0"

        Dim sSQL As String = ""

        Dim sEntity As String
        Dim lEntityKey As Long
        Dim lStatus As Int16

        Dim nDisplaySent As Int16

        ' The notification lists start as 0, and gain a key followed by a comma for each entry;
        ' the trailing comma is trimmed before use. Example: attendee 5 already displayed and
        ' attendee 9 not give 0,5 and 0,9.
        Dim sNotificationsNotNeeded As String = "0,"
        Dim sNotificationSendList As String = "0,"

        If attendees Is Nothing Then Exit Sub

        'Persist organizers first so that they aren't updated to attendees.  This
        'sucks since there could be a reason an organizer was added as an
        'attendee previously, but we don't have the ability to 'remember' that
        'and besides, they should always be organizers if they are an organizer on
        'an event.
        For X As Int16 = 0 To attendees.Length - 1

            sEntity = attendees(X)("Entity")
            lEntityKey = attendees(X)("EntityKey")
            lStatus = attendees(X)("Status")

            'Null is the same as 0 for the display sent flag since this is a new change and all null values
            'are old and therefore already sent out.  If the Null was allowed to pass, then their would be a discrepancy
            'when comparing to Null against 0 in SQL
            nDisplaySent = OverrideBlank(attendees(X)("DisplaySent"), 0, "")

            If sEntity = "Organizer" Then

                sOrganizers = sOrganizers & "," & lEntityKey

                If nDisplaySent = 1 Then
                    sNotificationsNotNeeded = sNotificationsNotNeeded & lEntityKey & ","
                End If

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@EntityKey", lEntityKey)
                getData.AddParameter("@Entity", sEntity)
                getData.AddParameter("@Status", lStatus)
                getData.ExecNonQuery("sptCalendarAttendeeInsert")

            End If

        Next

        For X As Int16 = 0 To attendees.Length - 1

            sEntity = attendees(X)("Entity")
            lEntityKey = attendees(X)("EntityKey")

            If sEntity = "Group" Then

                lStatus = attendees(X)("Status")
                sGroups = sGroups & "," & lEntityKey

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@EntityKey", lEntityKey)
                getData.AddParameter("@Entity", sEntity)
                getData.AddParameter("@Status", lStatus)
                getData.ExecNonQuery("sptCalendarAttendeeInsert")

            End If

        Next

        For X As Int16 = 0 To attendees.Length - 1

            sEntity = attendees(X)("Entity")
            lEntityKey = attendees(X)("EntityKey")
            lStatus = attendees(X)("Status")
            nDisplaySent = OverrideNull(attendees(X)("DisplaySent"), 0)

            If sEntity = "Attendee" Then

                ' Attendee keys are added to sOrganizers, so the list sent for the Attendee
                ' cleanup holds organizers and attendees together. Example: organizer 3 and
                ' attendee 8 give 0,3,8.
                sOrganizers = sOrganizers & "," & lEntityKey

                If nDisplaySent = 1 Then
                    sNotificationsNotNeeded = sNotificationsNotNeeded & lEntityKey & ","
                Else
                    sNotificationSendList = sNotificationSendList & lEntityKey & ","
                End If

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@EntityKey", lEntityKey)
                getData.AddParameter("@Entity", sEntity)
                getData.AddParameter("@Status", lStatus)
                getData.ExecNonQuery("sptCalendarAttendeeInsert")

            End If

        Next

        For X As Int16 = 0 To attendees.Length - 1

            sEntity = attendees(X)("Entity")
            lEntityKey = attendees(X)("EntityKey")
            lStatus = attendees(X)("Status")

            If sEntity = "Resource" Then

                sResources = sResources & "," & lEntityKey

                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@EntityKey", lEntityKey)
                getData.AddParameter("@Entity", sEntity)
                getData.AddParameter("@Status", lStatus)
                getData.ExecNonQuery("sptCalendarAttendeeInsert")

            End If

        Next

        'Only updating attendee related tables here. Folder table should be different.

        getData.RemoveParameters()
        ' Cleanup runs only after all inserts, so every list is complete. Each list is sent as
        ' VarChar 8000, which limits how many keys fit.
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@Entity", "Group")
        getData.AddParameter("@EntityKeys", SqlDbType.VarChar, 8000, sGroups)
        getData.ExecNonQuery("sptCalendarAttendeeInsertCleanup")

        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@Entity", "Attendee")
        getData.AddParameter("@EntityKeys", SqlDbType.VarChar, 8000, sOrganizers)
        getData.ExecNonQuery("sptCalendarAttendeeInsertCleanup")

        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@Entity", "Resource")
        getData.AddParameter("@EntityKeys", SqlDbType.VarChar, 8000, sResources)
        getData.ExecNonQuery("sptCalendarAttendeeInsertCleanup")

        getData.RemoveParameters()

        If Right(sNotificationsNotNeeded, 1) = "," Then
            sNotificationsNotNeeded = Left(sNotificationsNotNeeded, sNotificationsNotNeeded.Length - 1)
        End If
        If Right(sNotificationSendList, 1) = "," Then
            sNotificationSendList = Left(sNotificationSendList, sNotificationSendList.Length - 1)
        End If

        ' Organizer and attendee rows in the not-needed list are marked as sent. Rows in the send
        ' list are reset to NULL, so sendEmail's default filter, NoticeSent 0 or null, picks them
        ' up.
        sSQL = "Update tCalendarAttendee Set NoticeSent = 1 Where CalendarKey = " & calendarKey & " and Entity in ('Attendee','Organizer') and EntityKey in (" & sNotificationsNotNeeded & ")"
        getData.ExecNonQuery(CommandType.Text, sSQL, False)

        sSQL = "Update tCalendarAttendee Set NoticeSent = NULL Where CalendarKey = " & calendarKey & " and Entity in ('Attendee','Organizer') and EntityKey in (" & sNotificationSendList & ")"
        getData.ExecNonQuery(CommandType.Text, sSQL, False)

    End Sub

    ''' <summary>
    ''' Applies the link changes sent in parms links: insertedItems first, then deletedItems. Each
    ''' item is one procedure call, with Action insert or delete. A missing links object or missing
    ''' arrays are skipped.
    ''' </summary>
    Private Sub updateLinks(calendarKey As Long)

        Dim links As ASObject = parms("links")
        If links Is Nothing Then Exit Sub

        Dim links2 As ASObject
        Dim u As System.Array = links("insertedItems")
        If Not u Is Nothing Then
            Dim X As Long = 0
            Do While X <= u.Length - 1
                links2 = u(X)
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@Entity", links2("Entity"))
                getData.AddParameter("@EntityKey", links2("EntityKey"))
                getData.AddParameter("@Action", "insert")
                getData.ExecNonQuery("sptCalendarLinkUpdate")
                X += 1
            Loop
        End If
        u = links("deletedItems")
        If Not u Is Nothing Then
            Dim Y As Long = 0
            Do While Y <= u.Length - 1
                links2 = u(Y)
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", calendarKey)
                getData.AddParameter("@Entity", links2("Entity"))
                getData.AddParameter("@EntityKey", links2("EntityKey"))
                getData.AddParameter("@Action", "delete")
                getData.ExecNonQuery("sptCalendarLinkUpdate")
                Y += 1
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Builds one HTML body for the event, then sends a separate mail to each chosen recipient with
    ''' their own local times, a view link and an ICS attachment. The whole method sits in a Try
    ''' with an empty Catch, so any failure ends it silently, and the final NoticeSent update then
    ''' does not run.
    ''' </summary>
    Public Sub sendEmail(ByVal eventDetail As ASObject, Optional meetingCancelled As Boolean = False, Optional sendToAll As Boolean = False, Optional sendToList As String() = Nothing, Optional newCalendarEvent As Boolean = False)

        Try

            Dim m_oFunctions As New Functions
            Dim nCalendarKey As Long, blAllDayEvent As Boolean
            nCalendarKey = OverrideBlank(eventDetail("CalendarKey"), 0, "")

            blAllDayEvent = (OverrideBlank(eventDetail("AllDayEvent"), 0, "") = 1)

            'Global setting for notifications to go to staff only. This doesnt apply when notifications are going to a set list.
            Dim blToStaffOnly As Boolean = OverrideBlank(m_oFunctions.GetPreference(companyKey, "CalendarNotificationsToStaffOnly"), 0, "") = 1

            Dim body As String = "<body><style>body{FONT: 10pt Verdana, Geneva, Arial, Helvetica, sans-serif}</style>"

            ' For the opening sentence, cancelled wins over new. An event that is neither new nor
            ' cancelled reads as updated.
            If meetingCancelled Then
                body = body & "The following meeting has been cancelled. "
                body = body & "<br><br>"
            Else
                If newCalendarEvent Then
                    body = body & "You have been invited to the following meeting. "
                    body = body & "<br><br>"
                Else
                    body = body & "The following meeting has been updated. "
                    body = body & "<br><br>"
                End If
            End If

            'Get the Calendar Folder
            getData.RemoveParameters()
            getData.AddParameter("@CMFolderKey", OverrideBlank(eventDetail("ActualFolderKey"), 0, ""))
            getData.AddParameter("@CompanyKey", companyKey)
            getData.AddParameter("@FolderOnly", 1)

            ' A folder with no UserKey belongs to the company, so its name is shown as the public
            ' calendar. A user's folder adds nothing here.
            Dim dtFolder As DataRow = getData.ExecuteDataRow("sptCMFolderGet")
            If getData.Populated Then
                'Special Case. Folders belonging to a comany (as opposed to a user) are only applied the name
                If OverrideNull(dtFolder("UserKey"), 0) = 0 Then
                    body = body & "<b>Public calendar:</b> " & OverrideNull(dtFolder("FolderName")) & "<br>"
                End If
            End If

            'Subject
            body = body & "<b>Subject:</b> " & OverrideBlank(eventDetail("Subject")) & "<br>"

            'Location
            If OverrideBlank(eventDetail("Location")).Length > 0 Then
                body = body & "<b>Location: </b> " & eventDetail("Location") & "<br>"
            End If

            'Description
            If OverrideBlank(eventDetail("Description")).Length > 0 Then
                body = body & "<b>Description: </b> " & eventDetail("Description") & "<br>"
            End If

            'Project
            If OverrideBlank(eventDetail("ProjectKey"), 0, "") > 0 Then
                Dim drProject As DataRow = m_oFunctions.GetProjectRow(eventDetail("ProjectKey"))
                If Not drProject Is Nothing Then
                    body = body & "<b>Project:</b> " & OverrideNull(drProject("ProjectNumber")) & " - " & OverrideNull(drProject("ProjectName")) & "<br>"
                End If
            End If

            ' [!EVENTTIME!] and [!ApproveLink!] stay as placeholders in the shared body and are
            ' filled in per recipient in the loop below. Times depend on each recipient's zone,
            ' and the link depends on their user key.
            body = body & "[!EVENTTIME!]"

            If Not meetingCancelled Then
                If blAllDayEvent Then
                    body = body & "All Day Event"
                    body = body & "<br>"
                End If
            End If

            'Company Information
            If OverrideBlank(eventDetail("ContactUserKey"), 0, "") > 0 Then
                ' The contact block comes from the contact user's row: company, name, phone, email
                ' as a mailto link when present, and the address from FormatAddress.
                Dim drCommContact As DataRow = m_oFunctions.GetUserRow(eventDetail("ContactUserKey"))
                If Not drCommContact Is Nothing Then
                    body = body & "<b>Contact Information:</b><br>"
                    body = body & "Company: " & OverrideNull(drCommContact("CompanyName")) & "<BR>"
                    body = body & "Contact Name: " & OverrideNull(drCommContact("UserName")) & "<BR>"
                    Dim sContactAddress As String = "Phone: " & OverrideNull(drCommContact("Phone")) & "<br>"
                    Dim sEmail As String = OverrideNull(drCommContact("Email"))
                    If sEmail.Length > 0 Then
                        sContactAddress = sContactAddress & "Email: " & "<a class='ul' href='mailto:" & sEmail & "'>" & sEmail & "</a><br>"
                    End If
                    sContactAddress = sContactAddress & FormatAddress(drCommContact)
                    If sContactAddress.Length > 0 Then body = body & sContactAddress
                End If
            End If

            Dim dvListUsers As DataView

            'Get attendees
            If sendToList Is Nothing Then

                ' Without sendToList, the attendee rows do two jobs. They supply the list printed
                ' in the body, which is every entity except the organizer, so groups and resources
                ' appear too. After the filter is changed below, they also supply the recipients.
                getData.RemoveParameters()
                getData.AddParameter("@CalendarKey", nCalendarKey)
                dvListUsers = getData.ExecuteDataView("sptCalendarGetAttendees")
                dvListUsers.RowFilter = " Entity <> 'Organizer' "

                body = body & "<br><b>Attendees: </b><br>"
                For Each drowUser As DataRowView In dvListUsers
                    body = body & OverrideNull(drowUser("ContactName")) & "<br>"
                Next

                'Current user needs approval
                If Not meetingCancelled Then
                    ' A cancellation has no link placeholder, so its mails carry no view link.
                    body = body & "[!ApproveLink!]"
                End If

            Else

                ' Blank sendToList entries become 0, and the entries are joined into the IN list.
                ' The query also returns a blank Entity and EntityKey 0, so each row has the
                ' columns that the loop and BuildICS read. Example: 5 and 9 give IN(5,9).
                Dim ids As String = Join(Array.ConvertAll(sendToList, Function(id) OverrideBlank(id, 0, "").ToString), ",")
                Dim usersSQL As String = "SELECT UserKey, UserName AS ContactName, Email, TimeZoneIndex, '' AS Entity, 0 AS EntityKey FROM vUserName (nolock) WHERE UserKey IN(" & ids & ")"
                dvListUsers = getData.ExecuteDataView(CommandType.Text, usersSQL)

                'Test users need approval if the meeting was scheduled from the test screen
                body = body & "[!ApproveLink!]"

            End If

            body = body & "<br><br>The attached ICS file can be used to import this event into your calendar software if it supports ICS file types."

            body = body & "</body>"

            Dim oSession As New DBSession : oSession.Load("user", userKey)
            Dim oSmtp As New SMTP(oSession)
            ' The sender address and name fall back to the system address when the session user
            ' has none.
            oSmtp.From = OverrideBlank(oSession.UserEmail, oSession.SystemEmail("system@calendar.example"))
            oSmtp.FromName = OverrideBlank(oSession.UserName, oSession.SystemEmail("system@calendar.example"))

            ' This recipient filter replaces the body-listing filter. sendToAll mails everyone
            ' except organizers and groups. A cancellation mails only rows already notified
            ' (NoticeSent 1), whatever their entity. Otherwise only rows not yet notified are
            ' mailed. The staff-only clause keeps rows with no owner company, or with a user ID
            ' and no client/vendor login. With sendToList, no filter is applied.
            If sendToList Is Nothing Then
                If sendToAll Then
                    dvListUsers.RowFilter = " Entity NOT IN ( 'Organizer', 'Group' )"
                    If blToStaffOnly Then
                        dvListUsers.RowFilter = dvListUsers.RowFilter & " AND (ISNULL(OwnerCompanyKey, 0) = 0 OR (ISNULL(OwnerCompanyKey, 0) > 0 AND LEN(ISNULL(UserID, '')) > 0 AND ClientVendorLogin = 0)) "
                    End If
                Else
                    If meetingCancelled Then
                        dvListUsers.RowFilter = " Isnull(NoticeSent, 0) = 1 "
                        If blToStaffOnly Then
                            dvListUsers.RowFilter = dvListUsers.RowFilter & " AND (ISNULL(OwnerCompanyKey, 0) = 0 OR (ISNULL(OwnerCompanyKey, 0) > 0 AND LEN(ISNULL(UserID, '')) > 0 AND ClientVendorLogin = 0)) "
                        End If
                    Else
                        dvListUsers.RowFilter = " Entity NOT IN ( 'Organizer', 'Group' ) AND  Isnull(NoticeSent, 0) = 0"
                        If blToStaffOnly Then
                            dvListUsers.RowFilter = dvListUsers.RowFilter & " AND (ISNULL(OwnerCompanyKey, 0) = 0 OR (ISNULL(OwnerCompanyKey, 0) > 0 AND LEN(ISNULL(UserID, '')) > 0 AND ClientVendorLogin = 0)) "
                        End If
                    End If
                End If
            End If

            Dim SysCulture As New System.Globalization.CultureInfo(oSession.Culture)
            Dim body2 As String
            Dim userTimeZoneIndex As Integer
            Dim dtEventStartDate, dtEventEndDate As DateTime
            Dim sStartTime, sEndTime As String

            Dim sSiteURL As String = ""
            ' The view link uses a fixed local address when InstallLocation is DEVELOPMENT.
            ' Otherwise it uses the PublicSiteAddress setting passed through EndsWith, followed by
            ' the page path.
            If GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                sSiteURL = "http://localhost/WJAPP/default.aspx"
            Else
                sSiteURL = EndsWith(GetAppSetting("PublicSiteAddress"), "/") & "platinum/default.aspx"
            End If

            ' Recipients and attachments are cleared for each recipient, so nothing from the
            ' previous mail carries over.
            For Each drowUser In dvListUsers

                'Clear the mail for every user
                oSmtp.Recipients.Clear()
                oSmtp.DropAttachments()

                'Get the other information again
                userTimeZoneIndex = OverrideNull(drowUser("TimeZoneIndex"), OverrideBlank(eventDetail("TimeZoneIndex"), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""), ""))
                ' The zone chosen just above falls back from the recipient's TimeZoneIndex to the
                ' event's, then to the SystemTimeZoneIndex setting, then to 35. Start and end are
                ' converted from the event's zone into it.
                dtEventStartDate = ToLocalTime(OverrideBlank(eventDetail("DBEventStart")), userTimeZoneIndex, OverrideBlank(eventDetail("TimeZoneIndex"), userTimeZoneIndex, ""))
                dtEventEndDate = ToLocalTime(OverrideBlank(eventDetail("DBEventEnd")), userTimeZoneIndex, OverrideBlank(eventDetail("TimeZoneIndex"), userTimeZoneIndex, ""))

                If blAllDayEvent Then
                    sStartTime = Format(dtEventStartDate, SysCulture.DateTimeFormat.LongDatePattern)
                    sEndTime = Format(dtEventEndDate, SysCulture.DateTimeFormat.LongDatePattern)
                Else
                    sStartTime = Format(dtEventStartDate, SysCulture.DateTimeFormat.FullDateTimePattern) & " " & TimeZoneName(userTimeZoneIndex)
                    sEndTime = Format(dtEventEndDate, SysCulture.DateTimeFormat.FullDateTimePattern) & " " & TimeZoneName(userTimeZoneIndex)
                End If

                ' Rows with an invalid email get no mail, but they are still marked by the final
                ' NoticeSent update.
                If ValidateEMail(OverrideNull(drowUser("Email"))) Then

                    oSmtp.AddTo(OverrideNull(drowUser("Email")), OverrideNull(drowUser("ContactName")))

                    'Some browsers will block the onclick event calling the function if there are multiple events there (link, confirm, and event call).
                    'This redirect should work better.  Probably not much impact.
                    body2 = "<br><a href=" & sSiteURL & "?aid=user.meeting&k=" & nCalendarKey & "&io=%7B%22userKey%22%3A" & OverrideNull(drowUser("UserKey"), 0) & "%7D>Click here to view this meeting.</a>"

                    ' The link carries the event key in k, and a percent-encoded JSON object with
                    ' the recipient's userKey in io. body2 first holds just this link, then
                    ' becomes the full body with the link put in place of the placeholder.
                    body2 = Replace(body, "[!ApproveLink!]", body2)

                    If blAllDayEvent Then
                        oSmtp.SetHTMLBody(Replace(body2, "[!EVENTTIME!]", "<b>Date: </b> " & sStartTime & " to " & sEndTime & "<br>"))
                    Else
                        oSmtp.SetHTMLBody(Replace(body2, "[!EVENTTIME!]", "<b>Start Date/Time: </b> " & sStartTime & "<br><b>End Date/Time: </b> " & sEndTime & "<br>"))
                    End If

                    oSmtp.Subject = "Calendar Event Notification: " & OverrideBlank(eventDetail("Subject")) & " " & sStartTime

                    ' A new ICS is built for each recipient, from their entity, entity key and
                    ' zone. It is attached only when FileBuilt reports success.
                    Dim calICS As New GALTEVIO.Framework.Sync.ICS(getData, oSession.SystemEmail("system@calendar.example"), True)
                    calICS.BuildICS(nCalendarKey, OverrideNull(drowUser("Entity")), CLng(OverrideNull(drowUser("EntityKey"))), True, True, userTimeZoneIndex)
                    If calICS.FileBuilt Then
                        oSmtp.AddDataAttachment("Event" & nCalendarKey & ".ics", calICS.ICSData)
                    End If

                    oSmtp.SendMail()

                End If

            Next

            ' After the loop, every attendee row of the event that is not an organizer or group is
            ' marked NoticeSent. This includes rows that were filtered out or had no valid email,
            ' and it also happens after a sendToList mail.
            Dim SQL As String = "UPDATE tCalendarAttendee SET NoticeSent = 1 WHERE CalendarKey = " & nCalendarKey
            SQL = SQL & " AND Entity NOT IN ( 'Organizer', 'Group' ) "
            getData.RemoveParameters()
            getData.ExecNonQuery(CommandType.Text, SQL, False)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Joins the address lines with &lt;br&gt;, skipping blank second and third lines. With no
    ''' Address1, it returns an empty string. Example: Address1 A1, a blank Address2, City C, State
    ''' S and PostalCode P give A1&lt;br&gt;C, S P.
    ''' </summary>
    Private Function FormatAddress(row As DataRow) As String

        If OverrideNull(row("Address1")).Length = 0 Then Return ""

        Dim sAddress = OverrideNull(row("Address1"))
        If Len(OverrideNull(row("Address2"))) > 0 Then sAddress = sAddress & "<br>" & OverrideNull(row("Address2"))
        If Len(OverrideNull(row("Address3"))) > 0 Then sAddress = sAddress & "<br>" & OverrideNull(row("Address3"))
        sAddress = sAddress & "<br>" & OverrideNull(row("City")) & ", " & OverrideNull(row("State")) & " " & OverrideNull(row("PostalCode"))
        Return sAddress

    End Function

    ''' <summary>
    ''' Returns the organizer's calendars that the current user can use for this event. getEvent and
    ''' the getOrganizerCalendars request both use it.
    ''' </summary>
    Private Function getOrganizerCalendars(ByVal organizerKey As Long, ByVal calendarKey As Long) As DataTable

        getData.RemoveParameters()
        getData.AddParameter("@OrganizerKey", organizerKey)
        getData.AddParameter("@UserKey", userKey)
        getData.AddParameter("@CalendarKey", calendarKey)
        Return getData.ExecuteDataTable("spCalendarManagerGetOrganizerCalendars")

    End Function

    ''' <summary>
    ''' Returns the calendars of the current userKey, which getEvent may have replaced from its
    ''' request.
    ''' </summary>
    Public Function getUserCalendars() As DataTable

        getData.RemoveParameters()
        getData.AddParameter("@UserKey", userKey)
        Return getData.ExecuteDataTable("spCalendarManagerGetUserCalendars")

    End Function

    ''' <summary>
    ''' Write requests must name an application. A blank name adds error -5, and the caller returns
    ''' before touching any data.
    ''' </summary>
    Private Function validateApplicationParm(ByVal application As String) As Boolean
        If OverrideBlank(application).Length = 0 Then
            appendError("Application parameter is not set", "-5")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a conflict warning; recurring events are not checked. For each attendee with a user
    ''' row, their events are loaded into a Calendar in their own zone and filtered for overlaps.
    ''' Each resource is checked the same way in the event's zone. Names with conflicts are listed
    ''' one per line in a warning, so saving is never blocked.
    ''' </summary>
    Private Sub getAttendeeConflicts(calendarKey As Long, eventDetail As ASObject)

        Dim oFunctions As New Functions
        Dim dv, dvEvents As DataView
        Dim drv As DataRowView
        Dim strFilter As String
        Dim dr As DataRow, lKey As Long, strName As String

        Dim dtEventStartDate As DateTime = OverrideBlank(eventDetail("DBEventStart"))
        Dim dtEventEndDate As DateTime = OverrideBlank(eventDetail("DBEventEnd"))
        Dim nEventTimeZone As Long = OverrideBlank(eventDetail("TimeZoneIndex"), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""), "")
        Dim lTimeZone As Long
        Dim strMessage As String = ""

        'No recurring events.  Would be difficult to check and probably never needed
        If OverrideBlank(eventDetail("Recurring"), 0, "") = 1 Then Exit Sub

        'Check attendees
        strMessage = ""

        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        dv = getData.ExecuteDataView("sptCalendarGetAttendees")
        For Each drv In dv
            lKey = OverrideNull(drv("EntityKey"), 0)
            dr = oFunctions.GetUserRow(lKey)
            If Not dr Is Nothing Then
                strName = OverrideNull(dr("FirstName"), "") & " " & OverrideNull(dr("LastName"), "")
                ' The attendee's zone is their TimeZoneIndex, otherwise the SystemTimeZoneIndex
                ' setting as returned.
                lTimeZone = OverrideNull(dr("TimeZoneIndex"), GetAppSetting("SystemTimeZoneIndex"))
                Dim calAttendee As Calendar.Calendar
                calAttendee = getAttendeeCalendar(lKey, lTimeZone, eventDetail)
                If Not calAttendee Is Nothing Then
                    dvEvents = calAttendee.moRSEvents.Table.Copy.DefaultView()
                    If Not dvEvents Is Nothing Then
                        ' Another event overlaps when it starts before this one ends and ends
                        ' after this one starts, both converted to the attendee's zone. The
                        ' comparisons are strict. Example: an existing 10:00–11:00 event does not
                        ' conflict with a new 11:00–12:00 event, but 10:30–11:30 does. The event
                        ' itself and free entries (ShowTimeAs 1) are left out.
                        strFilter = "Key <> " & calendarKey
                        strFilter = strFilter & " And StartTime < '" & ToLocalTime(dtEventEndDate, lTimeZone, nEventTimeZone)
                        strFilter = strFilter & "' And EndTime > '" & ToLocalTime(dtEventStartDate, lTimeZone, nEventTimeZone) & "' "
                        strFilter = strFilter & " And ShowTimeAs <> 1 "
                        dvEvents.RowFilter = strFilter
                        If dvEvents.Count > 0 Then
                            If strMessage.Length = 0 Then
                                strMessage = strName
                            Else
                                strMessage = strMessage & vbCrLf & strName
                            End If
                        End If
                    End If
                End If
            End If
        Next
        dv.Dispose()

        'Check resources
        getData.RemoveParameters()
        getData.AddParameter("@CalendarKey", calendarKey)
        getData.AddParameter("@Entity", SqlDbType.VarChar, 50, "Resource")
        dv = getData.ExecuteDataView("sptCalendarAttendeeGetList")
        For Each drv In dv
            lKey = OverrideNull(drv("EntityKey"), 0)
            strName = OverrideNull(drv("AttendeeName"), "")
            Dim calResource As Calendar.Calendar
            calResource = getResourceCalendar(lKey, nEventTimeZone, eventDetail)
            If Not calResource Is Nothing Then
                dvEvents = calResource.moRSEvents.Table.Copy.DefaultView()
                If Not dvEvents Is Nothing Then
                    ' Resources use the same overlap test in the event's zone, but every event
                    ' counts, whatever its ShowTimeAs.
                    strFilter = "Key <> " & calendarKey
                    strFilter = strFilter & " And StartTime < '" & ToLocalTime(dtEventEndDate, nEventTimeZone)
                    strFilter = strFilter & "' And EndTime > '" & ToLocalTime(dtEventStartDate, nEventTimeZone) & "' "
                    dvEvents.RowFilter = strFilter
                    If dvEvents.Count > 0 Then
                        If strMessage.Length = 0 Then
                            strMessage = strName
                        Else
                            strMessage = strMessage & vbCrLf & strName
                        End If
                    End If
                End If
            End If
        Next

        If strMessage.Length > 0 Then
            strMessage = "Conflicts have been detected for:" & vbCrLf & strMessage
            appendWarning(strMessage, "")
        End If

    End Sub

    ''' <summary>
    ''' Builds a Calendar of a user's events in the user's zone, covering the event's span. Only
    ''' rows where the user is an attendee and that are not deleted are added. Recurring rows are
    ''' expanded by Recurrence into occurrences. All-day rows keep their own zone, falling back to
    ''' the setting and then 35; timed rows use the user's zone.
    ''' </summary>
    Private Function getAttendeeCalendar(ByVal lUserKey As Long, ByVal lUserTimeZoneIndex As Long, eventDetail As ASObject) As Calendar.Calendar

        Dim dv As DataView
        Dim drv As DataRowView
        Dim strMessage, strOptions As String
        Dim nSeq As Integer = 1
        Dim lTimeZone As Long
        Dim dtEventStart As Date = OverrideBlank(eventDetail("DBEventStart"))
        Dim dtEventEnd As Date = OverrideBlank(eventDetail("DBEventEnd"))
        Dim nEventTimeZone As Long = OverrideBlank(eventDetail("TimeZoneIndex"), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""), "")

        Dim cal As New Calendar.Calendar

        ' Only the dates are kept, so the window covers whole local days from the event's start
        ' date to its end date.
        cal.StartDate = ToLocalTime(dtEventStart, lUserTimeZoneIndex, nEventTimeZone).ToShortDateString
        cal.EndDate = ToLocalTime(dtEventEnd, lUserTimeZoneIndex, nEventTimeZone).ToShortDateString

        getData.RemoveParameters()
        getData.AddParameter("@UserKey", lUserKey)
        getData.AddParameter("@CompanyKey", companyKey)
        getData.AddParameter("@ProjectKey", 0)
        getData.AddParameter("@StartDate", dtEventStart)
        getData.AddParameter("@EndDate", dtEventEnd)
        getData.AddParameter("@LoggedUserKey", userKey)
        dv = getData.ExecuteDataView("sptCalendarGetEvents")

        Dim oRecur As New Recurrence
        Dim bBlockOutOnSchedule As Boolean


        If getData.Populated Then
            ' Recurrence gets its own copy of the events and the user's zone once. Its dates are
            ' set again for each recurring row.
            oRecur.mdvEvents = dv.Table.Copy.DefaultView
            oRecur.mlTimeZoneIndex = lUserTimeZoneIndex
            For Each drv In dv
                If OverrideNull(drv("AllDayEvent"), 0) = 1 Then
                    lTimeZone = OverrideNull(drv("TimeZoneIndex"), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""))
                Else
                    lTimeZone = lUserTimeZoneIndex
                End If
                bBlockOutOnSchedule = DBBool(drv("IsAttendee"))
                If drv("Deleted") = 1 Then bBlockOutOnSchedule = False
                If bBlockOutOnSchedule Then

                    nSeq = 1
                    strMessage = ""
                    strOptions = ""


                    If drv("Recurring") = 1 Then

                        oRecur.dteStartDate = cal.StartDate
                        ' One day is added so that occurrences on the last day of the window are
                        ' included.
                        oRecur.dteEndDate = cal.EndDate.AddDays(1)
                        oRecur.GetEvents(drv)

                        For Each objRow As DataRow In oRecur.dtResult.Rows
                            cal.AddEvent(nSeq, _
                                drv("CalendarKey"), _
                                OverrideNull(drv("Subject")), _
                                strOptions, _
                                OverrideNull(drv("Location")), _
                                ToLocalTime(objRow("EventStart"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.StartDate), _
                                ToLocalTime(objRow("EventEnd"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.EndDate), _
                                OverrideNull(drv("TypeColor"), "#cccccc"), _
                                strMessage, nSeq, _
                                 , drv("ShowTimeAs"))
                        Next

                        ' Cleared after each recurring row so its results do not carry over into
                        ' the next row.
                        oRecur.Clear()

                    Else

                        cal.AddEvent(nSeq, _
                                drv("CalendarKey"), _
                                OverrideNull(drv("Subject")), _
                                strOptions, _
                                OverrideNull(drv("Location")), _
                                ToLocalTime(drv("EventStart"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.StartDate), _
                                ToLocalTime(drv("EventEnd"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.EndDate), _
                                OverrideNull(drv("TypeColor"), "#cccccc"), _
                                strMessage, nSeq, _
                                 , drv("ShowTimeAs"))

                    End If
                End If
            Next
        End If
        Return cal

    End Function

    ''' <summary>
    ''' Works like getAttendeeCalendar, but for a resource. Every event that is not deleted blocks,
    ''' the window uses only the given zone, and every entry is colored #cccccc.
    ''' </summary>
    Private Function getResourceCalendar(ByVal lCalendarResourceKey As Long, ByVal lUserTimeZoneIndex As Long, eventDetail As ASObject) As Calendar.Calendar

        Dim dv As DataView
        Dim drv As DataRowView
        Dim strMessage, strOptions As String
        Dim nSeq As Integer = 1
        Dim lTimeZone As Long
        Dim dtEventStart As Date = OverrideBlank(eventDetail("DBEventStart"))
        Dim dtEventEnd As Date = OverrideBlank(eventDetail("DBEventEnd"))
        Dim nEventTimeZone As Long = OverrideBlank(eventDetail("TimeZoneIndex"), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""), "")

        Dim cal As New Calendar.Calendar

        cal.StartDate = ToLocalTime(dtEventStart, lUserTimeZoneIndex).ToShortDateString
        cal.EndDate = ToLocalTime(dtEventEnd, lUserTimeZoneIndex).ToShortDateString

        getData.RemoveParameters()
        getData.AddParameter("@CalendarResourceKey", lCalendarResourceKey)
        getData.AddParameter("@CompanyKey", companyKey)
        getData.AddParameter("@StartDate", dtEventStart)
        getData.AddParameter("@EndDate", dtEventEnd)
        dv = getData.ExecuteDataView("sptCalendarGetResourceEventList")

        Dim oRecur As New Recurrence
        Dim bBlockOutOnSchedule As Boolean

        If getData.Populated Then
            oRecur.mdvEvents = dv.Table.Copy.DefaultView
            oRecur.mlTimeZoneIndex = lUserTimeZoneIndex
            For Each drv In dv
                If OverrideNull(drv("AllDayEvent"), 0) = 1 Then
                    lTimeZone = OverrideNull(drv("TimeZoneIndex"), OverrideBlank(GetAppSetting("SystemTimeZoneIndex"), 35, ""))
                Else
                    lTimeZone = lUserTimeZoneIndex
                End If
                bBlockOutOnSchedule = True
                If drv("Deleted") = 1 Then bBlockOutOnSchedule = False
                If bBlockOutOnSchedule Then

                    nSeq = 1
                    strMessage = ""
                    strOptions = ""

                    If drv("Recurring") = 1 Then

                        oRecur.dteStartDate = cal.StartDate
                        oRecur.dteEndDate = cal.EndDate.AddDays(1)
                        oRecur.GetEvents(drv)

                        For Each objRow As DataRow In oRecur.dtResult.Rows
                            cal.AddEvent(nSeq, _
                                drv("CalendarKey"), _
                                OverrideNull(drv("Subject")), _
                                strOptions, _
                                OverrideNull(drv("Location")), _
                                ToLocalTime(objRow("EventStart"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.StartDate), _
                                ToLocalTime(objRow("EventEnd"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.EndDate), _
                                "#cccccc", _
                                strMessage, nSeq, _
                                , drv("ShowTimeAs"))
                        Next

                        oRecur.Clear()

                    Else

                        cal.AddEvent(nSeq, _
                                drv("CalendarKey"), _
                                OverrideNull(drv("Subject")), _
                                strOptions, _
                                OverrideNull(drv("Location")), _
                                ToLocalTime(drv("EventStart"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.StartDate), _
                                ToLocalTime(drv("EventEnd"), lTimeZone, OverrideNull(drv("TimeZoneIndex"), -1), cal.EndDate), _
                                "#cccccc", _
                                strMessage, nSeq, _
                                , drv("ShowTimeAs"))

                    End If
                End If
            Next
        End If
        Return cal

    End Function

#End Region

#Region "Add Item to Calendar UI"

    ''' <summary>
    ''' Returns one company's details with its default address, plus ContactValid. ContactValid is 1
    ''' when contactUserKey belongs to that company, and null otherwise. The local companyKey comes
    ''' from the request and hides the session field, so the query uses the requested company.
    ''' </summary>
    Public Function getCompanyData(ByVal request As ASObject) As ASObject
        If initRequest(request) = False Then Return response
        Dim contactUserKey As Long = OverrideBlank(parms("contactUserKey"), 0, "")
        Dim companyKey As Long = OverrideBlank(parms("companyKey"), 0, "")
        Dim SQL As String
        SQL = "Select c.CompanyKey,c.CompanyName,a.Address1,a.Address2,a.Address3,a.City,a.State,a.Country,"
        SQL = SQL & "a.PostalCode,c.Phone,c.Fax,c.WebSite,"
        SQL = SQL & "(select 1 from tUser where UserKey = " & contactUserKey
        SQL = SQL & " and CompanyKey = " & companyKey & ") as ContactValid"
        SQL = SQL & " from tCompany c (nolock) left join tAddress a (nolock)"
        SQL = SQL & " on c.DefaultAddressKey = a.AddressKey"
        SQL = SQL & " where c.CompanyKey = " & companyKey
        getData.RemoveParameters()
        addTable(getData.ExecuteDataTable(CommandType.Text, SQL))
        Return setResponse()
    End Function

    ''' <summary>
    ''' Lists active opportunities of the session company for one customer company. Without
    ''' viewOtherOppRight, only those managed by asUserKey (0 when absent) are returned.
    ''' </summary>
    Public Function checkForOpps(ByVal request As ASObject) As ASObject

        If initRequest(request) = False Then Return response
        Dim customerCompanyKey As Long = OverrideBlank(parms("contactCompanyKey"), 0, "")
        Dim viewOtherOppRight As Boolean = OverrideBlank(parms("viewOtherOppRight"), False, "")
        Dim asUserKey As Long = OverrideBlank(parms("asUserKey"), 0, "")
        Dim SQL As String
        SQL = "Select 'Opportunity' as Type, 'tLead' as Entity, l.LeadKey as EntityKey, l.Subject as LinkDescription"
        SQL = SQL & " from tLead l (nolock) inner join tLeadStatus ls (nolock) on l.LeadStatusKey = ls.LeadStatusKey "
        SQL = SQL & " Where ls.Active = 1 AND l.CompanyKey = " & companyKey
        SQL = SQL & " AND l.ContactCompanyKey = " & customerCompanyKey
        If viewOtherOppRight = False Then
            SQL = SQL & " AND AccountManagerKey = " & asUserKey
        End If
        SQL = SQL & " Order By Subject"
        getData.RemoveParameters()
        addTable(getData.ExecuteDataTable(CommandType.Text, SQL))
        Return setResponse()

    End Function

    ''' <summary>
    ''' Searches projects (area 1), companies (2) or opportunities (3) for linking to an event.
    ''' searchText is uppercased and matched anywhere with LIKE, except project descriptions, which
    ''' use the text as sent. Projects are limited to active ones the session user is assigned to.
    ''' </summary>
    Public Function linkSearch(ByVal request As ASObject) As ASObject

        Dim area As Integer, searchText As String, viewOtherCompaniesRight As Boolean
        Dim viewOtherOppRight As Boolean, oppFolderKeys As String

        If initRequest(request) = False Then Return response

        area = OverrideBlank(parms("area"), 0, "")
        searchText = DBSafe(OverrideBlank(parms("searchText"))).ToUpper
        viewOtherCompaniesRight = OverrideBlank(parms("viewOtherCompaniesRight"), False, "")
        viewOtherOppRight = OverrideBlank(parms("viewOtherOppRight"), False, "")
        oppFolderKeys = OverrideBlank(parms("oppFolderKeys"))
        ' Each comma-separated folder key is trimmed, and blank keys become 0. Example: 3, ,8
        ' becomes 3,0,8.
        If oppFolderKeys.Length > 0 Then oppFolderKeys = Join(Array.ConvertAll(oppFolderKeys.Split(","c), Function(key) OverrideBlank(key.Trim, 0, "").ToString), ",")

        Dim SQL As String
        Select Case area
            Case 1 'Projects
                SQL = "Select 'Project' as Type, 'tProject' as Entity, p.ProjectKey as EntityKey, p.ProjectNumber + ' ' + p.ProjectName as LinkDescription, p.ClientKey, c.CompanyName, p.BillingContact, u.FirstName + ' ' + u.LastName as PrimaryContactName"
                SQL = SQL & " from tProject p (nolock) inner join tAssignment a (nolock) on p.ProjectKey = a.ProjectKey"
                SQL = SQL & " left outer join tCompany c (nolock) on p.ClientKey = c.CompanyKey"
                SQL = SQL & " left outer join tUser u (nolock) on p.BillingContact = u.UserKey"
                SQL = SQL & " Where p.Active = 1 AND p.CompanyKey = " & companyKey & " AND a.UserKey = " & userKey
                SQL = SQL & " AND ( UPPER(ProjectNumber) like '%" & searchText & "%' "
                SQL = SQL & " OR UPPER(ProjectName) like '%" & searchText & "%' "
                SQL = SQL & " OR UPPER(c.CompanyName) like '%" & searchText & "%' "
                SQL = SQL & " OR Description like '%" & DBSafe(OverrideBlank(parms("searchText"))) & "%' )"
                SQL = SQL & " Order By c.CompanyName, p.ProjectNumber"

            Case 2 'Companies
                SQL = "Select 'Company' as Type, 'tCompany' as Entity, CompanyKey as EntityKey, CompanyName as LinkDescription from tCompany (nolock)"
                SQL = SQL & " Where Active = 1 and OwnerCompanyKey = " & companyKey
                ' Without viewOtherCompaniesRight, only companies managed by the session user are
                ' listed.
                If viewOtherCompaniesRight = False Then
                    SQL = SQL & " AND AccountManagerKey = " & userKey
                End If
                SQL = SQL & " AND UPPER(CompanyName) like '%" & searchText & "%' "
                SQL = SQL & " Order By CompanyName"

            Case 3  'Opportunities
                SQL = "Select 'Opportunity' as Type, 'tLead' as Entity, l.LeadKey as EntityKey, l.Subject as LinkDescription, c.CompanyName from tLead l (nolock) " + _
                 " inner join tLeadStatus ls (nolock) on l.LeadStatusKey = ls.LeadStatusKey" + _
                 " left join tCompany c (nolock) on l.ContactCompanyKey = c.CompanyKey" + _
                 " Where ls.Active = 1 AND l.CompanyKey = " & companyKey & " AND (UPPER(Subject) like '%" & searchText & "%'" + _
                 "     OR UPPER(c.CompanyName) like '%" & searchText & "%')"
                If viewOtherOppRight = False Then
                    SQL = SQL & " AND l.AccountManagerKey = " & userKey
                End If
                ' Opportunities without a folder are always included. Those in a folder are
                ' included only when that folder is in oppFolderKeys.
                If oppFolderKeys.Length > 0 Then
                    SQL = SQL & " AND (l.CMFolderKey is null OR l.CMFolderKey in (" & oppFolderKeys & "))"
                Else
                    SQL = SQL & " AND l.CMFolderKey is null"
                End If

                SQL = SQL & " Order By c.CompanyName, Subject"

        End Select

        getData.RemoveParameters()
        addTable(getData.ExecuteDataTable(CommandType.Text, SQL))
        Return setResponse()

    End Function

#End Region

    ''' <summary>
    ''' Reports an error by its message or, when useErrorCodes is set, by its code; this class uses
    ''' codes -1 to -5. The entity, row and type arguments pass through unchanged.
    ''' </summary>
    Public Sub appendError(ByVal message As String, ByVal code As String, Optional ByVal entity As String = "", Optional ByVal rowindexOrKey As String = "", Optional ByVal errorType As String = "")
        Dim messageToSet As String = IIf(useErrorCodes, code, message)
        MyBase.appendError(messageToSet, entity, rowindexOrKey, errorType)
    End Sub

End Class

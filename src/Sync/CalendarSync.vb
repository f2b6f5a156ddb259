' Reads and writes one user's calendar data for a named source system: events are fetched as
' DataViews or CalendarSyncEvent objects, rendered back as ICS text, and saved, inserted or
' deleted from icsParserEventProperties built out of parsed ICS input. Folder keys above
' 1000000000, 2000000000 and 3000000000 stand for a user's activities, tasks and forms, so
' getEvents and getFolder pick their source by key range and subtract the offset to get the user
' key. Event saves and deletes go through CalendarManager and activity saves through ActivityBase,
' while lookups and small updates run stored procedures or SQL text directly. The instance fields
' that carry call parameters are cleared and refilled by each method, so calls on one instance
' must not overlap.
Imports com.TheSilentGroup.Fluorine
Imports nsoftware.IPWorksSSL
Imports System.Globalization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.DirectoryServices

Namespace Sync

    Public Class CalendarSync
        Dim ro As RemoteObjectRequest
        Dim userKey As Long
        Dim companyKey As Long
        ''' <summary>
        ''' Source system name fixed at construction: CalDAV turns on attendee merging, Google and
        ''' Exchange skip the sequence write in updateEvent, Exchange lets insertEvent reuse
        ''' existing attendees, and the name is sent with every event save and delete.
        ''' </summary>
        Dim application As String
        Dim calMgr As CalendarManager
        ''' <summary>
        ''' Zone index handed to every icsParserEventProperties built here, to the ICS text of
        ''' parents and children, and to insertActivity's local-time conversion; updateActivity uses
        ''' the activity's own TimeZoneIndex instead.
        ''' </summary>
        Dim timeZoneIndex As Integer
        Dim d As New DAL
        Dim u As New Utilities

        ''' <summary>
        ''' Throws when the application name comes out empty, because the save and delete paths
        ''' branch on it; calMgr and ro are built once here with this company and user and are
        ''' reused by most methods.
        ''' </summary>
        Sub New(ByVal userKey As Long, ByVal companyKey As Long, ByVal application As String, Optional ByVal timeZoneIndex As Integer = 35)
            If u.OverrideBlank(application).Length = 0 Then
                Throw New Exception("application variable not set for CalendarSync class")
            End If
            Me.userKey = userKey
            Me.companyKey = companyKey
            Me.application = application
            Me.timeZoneIndex = timeZoneIndex
            ro = New RemoteObjectRequest(companyKey, userKey)
            calMgr = New CalendarManager
        End Sub

        ''' <summary>
        ''' Edit levels compared with CalendarSyncEvent.editLevel: setUserFolderKey acts only at
        ''' EDIT, and getICSTextIncludingChildren needs at least VIEW to emit a parent seen through
        ''' another folder.
        ''' </summary>
        Public Const EVENT_EDIT_LEVEL_NONE As Integer = 0
        Public Const EVENT_EDIT_LEVEL_VIEW As Integer = 1
        Public Const EVENT_EDIT_LEVEL_EDIT As Integer = 2

        ''' <summary>
        ''' Returns rows for one folder between startDate and endDate, choosing the source by the
        ''' size of CMFolderKey: above 3000000000 forms, above 2000000000 tasks, above 1000000000
        ''' activities, otherwise real calendar folders. keysOnly and lastModified matter only for
        ''' real folders and subOpts only for tasks. Each branch returns its view when it has rows;
        ''' a branch with no rows falls through to the final Return Nothing, so callers get Nothing
        ''' rather than an empty view.
        ''' </summary>
        Public Function getEvents(ByVal CMFolderKey As Long, ByVal startDate As Date, ByVal endDate As Date, Optional ByVal keysOnly As Boolean = False, Optional ByVal subOpts As SubcriptionTaskOpts = Nothing, Optional ByVal lastModified As Date = #1/1/1901#) As DataView
            Dim sql As String = ""
            Dim sqlGroupBy As String = ""

            ' The order of tests matters: 3000000042 also exceeds the lower thresholds, so testing
            ' the largest offset first routes it to forms, with @UserKey 3000000042 - 3000000000 =
            ' 42.
            If CMFolderKey > 3000000000 Then
                d.RemoveParameters()
                d.AddParameter("@UserKey", CMFolderKey - 3000000000)
                d.AddParameter("@StartDate", u.DBDateValue(startDate))
                d.AddParameter("@EndDate", u.DBDateValue(endDate))
                getEvents = d.ExecuteDataView("spCalendarManagerGetForms")
                ' A populated result ends the function with the view already assigned to
                ' getEvents; otherwise control reaches Return Nothing.
                If d.Populated() Then
                    Exit Function
                End If
            ElseIf CMFolderKey > 2000000000 Then
                ' Without subscription options the stored procedure is used, asking it to exclude
                ' completed tasks; with options the SQL below is built instead so the task-type,
                ' project and client filters can be added.
                If subOpts Is Nothing Then
                    d.RemoveParameters()
                    d.AddParameter("@UserKey", CMFolderKey - 2000000000)
                    d.AddParameter("@StartDate", u.DBDateValue(startDate))
                    d.AddParameter("@EndDate", u.DBDateValue(endDate))

                    d.AddParameter("@ExcludeCompletedTasks", 1)
                    d.AddParameter("@PredecessorsComplete", 0)

                    getEvents = d.ExecuteDataView("spCalendarManagerGetTasks")
                Else

                    ' If task type 4 is selected (Project) - use special query
                    If subOpts.TaskType = 4 Then

                        ' Project mode returns one row per project with TaskKey 0. The second join
                        ' tsk spans every task of the project, so EventStart is the earliest
                        ' PlanStart and EventEnd the latest PlanComplete across the whole project,
                        ' while the WHERE clause on t decides which projects appear: those with a
                        ' task of this user under 100 percent inside the date range.
                        sql = "SELECT	TaskKey = 0, ISNULL(p.ProjectNumber, '') + '-' + ISNULL(p.ProjectName, '') AS TaskName," _
                            & " MIN(tsk.PlanStart) AS EventStart, " _
                            & " MAX(tsk.PlanComplete) AS EventEnd, " _
                            & " p.ProjectKey, p.ProjectColor, ISNULL(p.ProjectNumber, '') + '-' + ISNULL(p.ProjectName, '') AS ProjectName, " _
                            & " ISNULL(c.CustomerID, '') + '-' + ISNULL(c.CompanyName, '') AS Client, u.UserName, p.StatusNotes, p.DetailedNotes " _
                            & " FROM	tTask t (nolock) INNER JOIN tTaskUser tu (nolock) ON t.TaskKey = tu.TaskKey " _
                            & " INNER JOIN tProject p (nolock) ON t.ProjectKey = p.ProjectKey " _
                            & " INNER JOIN tTask tsk (nolock) ON tsk.ProjectKey = t.ProjectKey " _
                            & " LEFT JOIN tCompany c (nolock) ON p.ClientKey = c.CompanyKey " _
                            & " INNER JOIN vUserName u (nolock) ON tu.UserKey = u.UserKey " _
                            & " WHERE	t.PlanStart >= '" & startDate & "'" _
                            & " AND	t.PlanComplete <= '" & endDate & "'" _
                            & " AND	tu.UserKey = " & CMFolderKey - 2000000000 _
                            & " AND	(ISNULL(t.PercComp, 0) <> 100 OR 1 = 0)"

                        ' Every non-aggregated column of the project SELECT has to be repeated
                        ' here for the MIN and MAX to be accepted; adding a column above means
                        ' adding it here too.
                        sqlGroupBy = " GROUP BY p.ProjectKey, p.ProjectColor, ISNULL(p.ProjectNumber, '') + '-' + ISNULL(p.ProjectName, '')," _
                            & " ISNULL(c.CustomerID, '') + '-' + ISNULL(c.CompanyName, ''), u.UserName, p.StatusNotes, p.DetailedNotes"

                    Else
                        ' Per-task mode: when ShowOnCalendar is 1 the task's own EventStart and
                        ' EventEnd are shown, otherwise its PlanStart and PlanComplete; the range
                        ' test still uses the plan dates in both cases.
                        sql = "SELECT	t.TaskKey, ISNULL(p.ProjectNumber,'') + ':' + ISNULL(t.TaskID, '') + '-' + ISNULL(t.TaskName, '') AS TaskName, t.ShowOnCalendar," _
                            & "   Case t.ShowOnCalendar" _
                            & "       WHEN 1 THEN t.EventStart" _
                            & "       ELSE t.PlanStart" _
                            & "   END AS EventStart," _
                            & "   Case t.ShowOnCalendar" _
                            & "       WHEN 1 THEN t.EventEnd" _
                            & "       ELSE t.PlanComplete" _
                            & "   END AS EventEnd," _
                            & " p.ProjectKey," _
                            & " p.ProjectColor," _
                            & " ISNULL(p.ProjectNumber, '') + '-' + ISNULL(p.ProjectName, '') AS ProjectName," _
                            & " ISNULL(c.CustomerID, '') + '-' + ISNULL(c.CompanyName, '') AS Client," _
                            & " u.UserName," _
                            & " p.StatusNotes," _
                            & " p.DetailedNotes" _
                            & " FROM	tTask t (nolock)" _
                            & " INNER JOIN tTaskUser tu (nolock) ON t.TaskKey = tu.TaskKey" _
                            & " INNER JOIN tProject p (nolock) ON t.ProjectKey = p.ProjectKey" _
                            & " LEFT JOIN tCompany c (nolock) ON p.ClientKey = c.CompanyKey" _
                            & " INNER JOIN vUserName u (nolock) ON tu.UserKey = u.UserKey" _
                            & " WHERE	t.PlanStart >= '" & startDate & "'" _
                            & " AND	t.PlanComplete <= '" & endDate & "'" _
                            & " AND	tu.UserKey = " & CMFolderKey - 2000000000 _
                            & " AND	(ISNULL(t.PercComp, 0) <> 100 OR 1 = 0)"
                    End If


                    ' Handle filters for tasks vs subtasks vs all 
                    Select Case subOpts.TaskType
                        ' Types 1 and 2 filter on tTask.TaskType and type 3 keeps tasks not hidden
                        ' from clients; type 4 or any other value adds nothing here, type 4 having
                        ' already changed the query shape above.
                        Case 1
                            sql = sql & " AND t.TaskType = 1"
                        Case 2
                            sql = sql & " AND t.TaskType = 2"
                        Case 3
                            sql = sql & " AND t.HideFromClient = 0"
                    End Select
                    ' Parameters are reset only now, after the text is built, because the next two
                    ' filters add their own; the project and client values are bound rather than
                    ' pasted into the text.
                    d.RemoveParameters()
                    ' A blank ProjectNumber or ClientID adds no condition, so with both blank only
                    ' the user, date and completion filters apply.
                    If Len(subOpts.ProjectNumber) > 0 Then
                        sql = sql & " AND p.ProjectNumber = @ProjectNumber"
                        d.AddParameter("@ProjectNumber", subOpts.ProjectNumber)
                    End If

                    If Len(subOpts.ClientID) > 0 Then
                        sql = sql & " AND c.CustomerID = @ClientID"
                        d.AddParameter("@ClientID", subOpts.ClientID)
                    End If

                    ' The GROUP BY goes last so that the optional filters above land in the WHERE
                    ' clause; outside project mode sqlGroupBy is still empty and adds nothing.
                    sql = sql & sqlGroupBy
                    getEvents = d.ExecuteDataView(CommandType.Text, sql)
                End If
                If d.Populated() Then
                    Exit Function
                End If
            ElseIf CMFolderKey > 1000000000 Then
                ' Activities folder: the owner comes from the key minus 1000000000, and the
                ' current user is sent separately as @LoggedUserKey, so viewing another user's
                ' activities passes two different keys.
                d.RemoveParameters()
                d.AddParameter("@UserKey", CMFolderKey - 1000000000)
                d.AddParameter("@LoggedUserKey", Me.userKey)
                d.AddParameter("@StartDate", u.DBDateValue(startDate))
                d.AddParameter("@EndDate", u.DBDateValue(endDate))
                d.AddParameter("@ExcludeCompletedActivities", 1)
                getEvents = d.ExecuteDataView("spCalendarManagerGetActivities")
                If d.Populated Then
                    Exit Function
                End If
            Else
                ' Real calendar folders pass the key unchanged together with this instance's user
                ' and company.
                d.RemoveParameters()
                d.AddParameter("@UserKey", userKey)
                d.AddParameter("@CompanyKey", companyKey)
                d.AddParameter("@CMFolderKey", CMFolderKey)
                d.AddParameter("@StartDate", u.DBDateValue(startDate))
                d.AddParameter("@EndDate", u.DBDateValue(endDate))
                d.AddParameter("@KeysOnly", u.BoolToDB(keysOnly))
                ' 1/1/1901 is the default that means no change-date filter; any other value is
                ' sent as @LastModified.
                If lastModified <> #1/1/1901# Then
                    d.AddParameter("@LastModified", u.DBDateValue(lastModified))
                End If
                getEvents = d.ExecuteDataView("spCalendarManagerGetEvents")
                If d.Populated() Then
                    Exit Function
                End If
            End If
            ' Reached only when the chosen branch returned no rows.
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads one calendar event by key in abbreviated form through CalendarManager and wraps it
        ''' for this user; like the UID overload, the result then goes through setUserFolderKey.
        ''' </summary>
        Public Function getEvent(ByVal calendarKey As Long) As CalendarSyncEvent
            With ro
                .clearParams()
                .addParam("calendarKey", calendarKey)
                .addParam("userKey", userKey)
                .addParam("abbreviated", True)
            End With
            getEvent = New CalendarSyncEvent(calMgr.getEvent(ro), userKey)
            setUserFolderKey(getEvent)
            Return getEvent
        End Function


        ''' <summary>
        ''' Looks up an event by UID; CMFolderKey -1 and parentOnly False are the defaults, and
        ''' parentOnly is converted with DBBoolValue before sending.
        ''' </summary>
        Public Function getEvent(ByVal UID As String, Optional ByVal CMFolderKey As Long = -1, Optional ByVal parentOnly As Boolean = False, Optional ByVal application As String = "") As CalendarSyncEvent
            With ro
                .clearParams()
                .addParam("UID", UID)
                .addParam("CMFolderKey", CMFolderKey)
                .addParam("parentOnly", u.DBBoolValue(parentOnly))
                .addParam("userKey", userKey)
                .addParam("abbreviated", True)
                ' This is the optional application parameter, not the instance field, so callers
                ' that omit it send an empty name.
                .addParam("application", application)
            End With
            getEvent = New CalendarSyncEvent(calMgr.getEvent(ro), userKey)
            setUserFolderKey(getEvent)
            Return getEvent
        End Function

        ''' <summary>
        ''' Finds the calendar key of an event in folderKey whose subject, start and end match the
        ''' first parsed ICS event; the match itself is made by CalendarManager.
        ''' </summary>
        Public Function getCalendarKeyFromSubjectDate(ByVal events As System.Array, ByVal folderKey As Long) As Long
            ' Only events(0) is read, so an empty array throws IndexOutOfRangeException; the event
            ' is parsed with this instance's zone index.
            Dim eventProp = New icsParserEventProperties(events(0), icsParser.PARSER_COMPONENT.DDAY, Me.timeZoneIndex)
            With ro
                .clearParams()
                .addParam("companyKey", companyKey)
                .addParam("userKey", userKey)
                .addParam("folderKey", folderKey)
                .addParam("eventSubject", eventProp.subject)
                .addParam("eventStart", eventProp.eventStart)
                .addParam("eventEnd", eventProp.eventEnd)
                .addParam("abbreviated", True)
            End With
            getCalendarKeyFromSubjectDate = calMgr.getCalendarKeyFromSubjectDate(ro)
        End Function

        ''' <summary>
        ''' Finds an event locally rather than through CalendarManager, matching subject, exact
        ''' start and end, and this user's attendee row in the properties' userCMFolderKey. The
        ''' DataTable is nested as data.table in new ASObjects before CalendarSyncEvent wraps it,
        ''' the same nesting getForm and getTask use under their own names.
        ''' </summary>
        Public Function getEventByParms(ByVal eventProp As icsParserEventProperties) As CalendarSyncEvent
            Dim sqlQuery = ""
            Dim data = New ASObject
            Dim obj = New ASObject

            ' The attendee join lets the user and folder conditions apply, since CMFolderKey and
            ' EntityKey are read from tCalendarAttendee rather than tCalendar.
            sqlQuery = sqlQuery & "SELECT * FROM tCalendar c (NOLOCK) INNER JOIN tCalendarAttendee ca (NOLOCK) ON c.CalendarKey = ca.CalendarKey "
            sqlQuery = sqlQuery & "WHERE c.Subject = @Subject "
            sqlQuery = sqlQuery & "AND c.EventStart = @EventStart "
            sqlQuery = sqlQuery & "AND c.EventEnd = @EventEnd "
            sqlQuery = sqlQuery & "AND ca.EntityKey = @EntityKey "
            sqlQuery = sqlQuery & "AND ca.CMFolderKey = @CMFolderKey"

            d.RemoveParameters()
            d.AddParameter("@Subject", eventProp.subject)
            d.AddParameter("@EventStart", eventProp.eventStart)
            d.AddParameter("@EventEnd", eventProp.eventEnd)
            d.AddParameter("@EntityKey", userKey)
            d.AddParameter("@CMFolderKey", eventProp.userCMFolderKey)
            Dim sqlTable As DataTable = d.ExecuteDataTable(CommandType.Text, sqlQuery)
            data.Add("table", sqlTable)
            obj.Add("data", data)
            getEventByParms = New CalendarSyncEvent(obj, userKey)
            ' Goes through setUserFolderKey like the getEvent overloads, so edit-level handling
            ' matches whichever lookup found the event.
            setUserFolderKey(getEventByParms)
            Return getEventByParms
        End Function

        ''' <summary>
        ''' For events the user can edit but did not organize, copies the event's userCMFolderKey
        ''' into eventData as UserFolderKey, so that updateEvent later sends it along with the rest
        ''' of the event data.
        ''' </summary>
        Private Sub setUserFolderKey(ByRef syncEvent As CalendarSyncEvent)
            With syncEvent
                If .editLevel = EVENT_EDIT_LEVEL_EDIT Then
                    With .eventData
                        ' Example: editLevel 2, OrganizerKey 17 and current user 42 set
                        ' UserFolderKey; OrganizerKey 42 changes nothing, and edit levels 0 or 1
                        ' never reach this test.
                        If u.OverrideBlank(.Item("OrganizerKey"), 0, "") <> userKey Then
                            .Item("UserFolderKey") = syncEvent.userCMFolderKey
                        End If
                    End With
                End If
            End With
        End Sub

        ''' <summary>
        ''' Loads an activity by key through ActivityBase and tags the result with the activity
        ''' type; unlike the event getters there is no setUserFolderKey step.
        ''' </summary>
        Public Function getActivity(ByVal activityKey As Long) As CalendarSyncEvent
            With ro
                .clearParams()
                .addParam("ActivityKey", activityKey)
            End With
            Return New CalendarSyncEvent(New ActivityBase().getData(ro), userKey, CalendarSyncEvent.enEventType.activity)
        End Function

        ''' <summary>
        ''' Reads a form with sptFormGet and wraps the table as data.form, typed as forms, which
        ''' getICSTextIncludingChildren renders directly without child rows; getTask below does the
        ''' same with sptTaskGet and data.task.
        ''' </summary>
        Public Function getForm(ByVal formKey As Long) As CalendarSyncEvent
            Dim form As DataTable
            Dim data As New ASObject
            Dim obj As New ASObject

            d.RemoveParameters()
            d.AddParameter("@FormKey", SqlDbType.Int, formKey)
            form = d.ExecuteDataTable("sptFormGet")
            data.Add("form", form)
            obj.Add("data", data)
            Return New CalendarSyncEvent(obj, userKey, CalendarSyncEvent.enEventType.forms)
        End Function
        Public Function getTask(ByVal taskKey As Long) As CalendarSyncEvent
            Dim task As DataTable
            Dim data As New ASObject
            Dim obj As New ASObject

            d.RemoveParameters()
            d.AddParameter("@TaskKey", SqlDbType.Int, taskKey)
            task = d.ExecuteDataTable("sptTaskGet")
            data.Add("task", task)
            obj.Add("data", data)
            Return New CalendarSyncEvent(obj, userKey, CalendarSyncEvent.enEventType.tasks)
        End Function
        ''' <summary>
        ''' Same lookup as getEvent by UID, under a name that pairs with getActivityByUID.
        ''' </summary>
        Public Function getEventByUID(ByVal UID As String, Optional ByVal CMFolderKey As Long = -1, Optional ByVal parentOnly As Boolean = False, Optional ByVal application As String = "") As CalendarSyncEvent
            Return getEvent(UID, CMFolderKey, parentOnly, application)
        End Function

        ''' <summary>
        ''' The activity key comes from CalendarManager's UID lookup, then getActivity loads it.
        ''' </summary>
        Public Function getActivityByUID(ByVal UID As String) As CalendarSyncEvent
            Return getActivity(calMgr.getActivityKeyByUID(UID))
        End Function

        ''' <summary>
        ''' Builds ICS text for an event and its child rows as one VCALENDAR block. beginTag and
        ''' endTag let a caller join several events into one calendar by leaving out the outer
        ''' lines. CMFolderKey is the folder being viewed and decides both whether a parent seen
        ''' through another folder is shown and which children are fetched.
        ''' </summary>
        Public Function getICSTextIncludingChildren(ByVal parentEvent As CalendarSyncEvent, ByVal systemEmail As String, Optional ByVal beginTag As Boolean = True, Optional ByVal endTag As Boolean = True, Optional ByVal CMFolderKey As Long = -1, Optional ByVal RequestSource As String = "") As String
            Dim icsText As String = ""
            Dim e As CalendarSyncEvent

            Dim includeParent As Boolean = False

            ' The parent is emitted when the user is an attendee with any status above 0, the
            ' event is public, or it sits in the viewed folder, is seen from a different user
            ' folder and may at least be viewed; status 3 (declined, as noted below) excludes it
            ' in every case. Example: attendeeStatus 0, not public, actualFolderKey 500,
            ' userCMFolderKey 600, editLevel 1, CMFolderKey 500 gives True.
            If (parentEvent.attendeeStatus > 0 Or parentEvent.isPublic Or (Not parentEvent.actualFolderKey = parentEvent.userCMFolderKey And parentEvent.editLevel >= EVENT_EDIT_LEVEL_VIEW And parentEvent.actualFolderKey = CMFolderKey)) And Not parentEvent.attendeeStatus = 3 Then
                ' The parent's own text opens the calendar when beginTag is set but never closes
                ' it, so children and the END line can follow.
                icsText = icsText & parentEvent.icsText(d, systemEmail, beginTag, False, True, False, CMFolderKey, Nothing, RequestSource, Me.timeZoneIndex)
                includeParent = True    'parent status and category will be sent when we process child events
            Else
                ' When the parent is left out, only the opening line is written, and only if
                ' requested.
                If beginTag Then
                    icsText = icsText & "BEGIN:VCALENDAR" & ControlChars.CrLf
                End If
            End If

            ' Activities, tasks and forms have no child rows, so their own text is appended
            ' instead, with folder key -1 and no zone index.
            If parentEvent.eventType = CalendarSyncEvent.enEventType.activity Or parentEvent.eventType = CalendarSyncEvent.enEventType.tasks Or parentEvent.eventType = CalendarSyncEvent.enEventType.forms Then
                icsText = icsText & parentEvent.icsText(d, systemEmail, False, False, False, False, -1, Nothing, RequestSource)
            Else
                ' Child keys come from the parent's UID and key within the viewed folder; Nothing
                ' means no children and skips the loop.
                Dim cv As DataView = calMgr.getCalendarKeysByUIDAndParentKey(parentEvent.UID, parentEvent.calendarKey, CMFolderKey)

                If Not cv Is Nothing Then
                    cv.RowFilter = "Deleted <> 1 AND AttendeeStatus <> 3"   ' Declined Status
                    For Each dr As DataRowView In cv
                        ' Rows with a missing or zero key are skipped.
                        Dim calendarKey As Long = u.OverrideNull(dr("CalendarKey"), 0)
                        If calendarKey > 0 Then
                            ' Each child is reloaded through getEvent by key, so it gets the
                            ' abbreviated data and the UserFolderKey rule; children that fail to
                            ' load are dropped by the eventLoaded check.
                            e = getEvent(calendarKey)
                            If e.eventLoaded Then
                                ' includeParent and its negation are passed so each child's text
                                ' reflects whether the parent was written above; parentEvent is
                                ' handed over with them.
                                icsText = icsText & e.icsText(d, systemEmail, False, False, includeParent, Not includeParent, -1, parentEvent, RequestSource, Me.timeZoneIndex)
                            End If
                        End If
                    Next
                End If
            End If

            ' The closing line is written even when neither the parent nor any child produced
            ' text, so begin and end tags stay balanced only if the caller passes matching flags.
            If endTag Then
                icsText = icsText & "END:VCALENDAR" & ControlChars.CrLf
            End If
            Return icsText
        End Function

        ''' <summary>
        ''' Resolves a calendar folder by name for this company. The name activities, in any case,
        ''' yields a synthetic folder keyed 1000000000 plus the given userKey instead of a database
        ''' lookup. The userKey parameter picks whose folder is looked up, while the rights checks
        ''' use the instance's own user. A name that isn't found returns a folder with folderLoaded
        ''' never set.
        ''' </summary>
        Public Function getFolder(ByVal folderName As String, ByVal userKey As Long, ByRef s As DBSession) As CalendarSyncFolder
            Dim dv As DataView
            Dim row As DataRowView
            Dim folder As New CalendarSyncFolder

            If u.OverrideBlank(folderName).ToLower = "activities" Then
                With folder
                    ' Example: userKey 42 gives CMFolderKey 1000000042, the same key getEvents
                    ' maps back to the activities of user 42.
                    .CMFolderKey = 1000000000 + userKey
                    getActivityFolderRights(folder, s)
                    .folderColor = getFolderColor(.CMFolderKey, s)
                    .folderName = folderName
                    .folderLoaded = True
                End With
            Else
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", companyKey)
                d.AddParameter("@UserKey", userKey)
                d.AddParameter("@Entity", "tCalendar")
                d.AddParameter("@FolderName", folderName)
                dv = d.ExecuteDataView("sptCMFolderGetByName")
                If d.Populated Then
                    ' Only the first matching row is used if several folders share the name.
                    row = dv(0)
                    folder.CMFolderKey = u.OverrideNull(row("CMFolderKey"), 0)
                    ' Rights are resolved for the instance's user, not the userKey parameter,
                    ' since getFolderRights reads the field.
                    getFolderRights(folder)
                    folder.folderColor = getFolderColor(folder.CMFolderKey, s)
                    folder.folderLoaded = True
                End If
            End If
            getFolder = folder
            folder = Nothing
        End Function

        ''' <summary>
        ''' The folder's name, and with a session its color as the lookup by name gives it.
        ''' </summary>
        Public Function getFolder(ByVal folderKey As Long, Optional ByRef s As DBSession = Nothing) As CalendarSyncFolder
            Dim dr As DataRow
            Dim folder As New CalendarSyncFolder

            With d
                .RemoveParameters()
                .AddParameter("@CMFolderKey", folderKey)
                .AddParameter("@CompanyKey", companyKey)
                .AddParameter("@FolderOnly", 1)     'to avoid other overhead associated with sharing and user prefs
                dr = .ExecuteDataRow("sptCMFolderGet")
                ' A key that isn't found returns a folder with folderLoaded never set and no
                ' rights looked up.
                If .Populated Then
                    folder.CMFolderKey = u.OverrideNull(dr("CMFolderKey"), 0)
                    getFolderRights(folder)
                    folder.folderName = u.OverrideNull(dr("FolderName"), "")
                    If s IsNot Nothing Then folder.folderColor = getFolderColor(folder.CMFolderKey, s)
                    folder.folderLoaded = True
                End If
            End With
            getFolder = folder
            folder = Nothing
        End Function


        ''' <summary>
        ''' Asks spCalendarManagerGetCalendarRights for the instance user's rights on the folder and
        ''' keeps only the two flags; only a returned value of 1 becomes True.
        ''' </summary>
        Private Sub getFolderRights(ByRef syncFolder As CalendarSyncFolder)
            With d
                .RemoveParameters()
                .AddParameter("@CMFolderKey", syncFolder.CMFolderKey)
                .AddParameter("@UserKey", userKey)
                .AddParameter("@CanView", SqlDbType.TinyInt, ParameterDirection.Output)
                .AddParameter("@CanEdit", SqlDbType.TinyInt, ParameterDirection.Output)
                .AddParameter("@DefaultCalendarColor", SqlDbType.VarChar, ParameterDirection.Output, 50)
                .AddParameter("@FolderIsPublic", SqlDbType.TinyInt, ParameterDirection.Output)
                .ExecNonQuery("spCalendarManagerGetCalendarRights")
                syncFolder.canView = u.OverrideNull(.GetParameterValue("@CanView"), 0) = 1
                syncFolder.canEdit = u.OverrideNull(.GetParameterValue("@CanEdit"), 0) = 1
            End With
        End Sub

        ''' <summary>
        ''' Rights on a synthetic activities folder, with the owner recovered by subtracting
        ''' 1000000000. Example: folder 1000000042 viewed by user 42 gets full view and edit; viewed
        ''' by user 7 it needs the session right viewOtherActivities, and without it canView and
        ''' canEdit are left as they were.
        ''' </summary>
        Private Sub getActivityFolderRights(ByRef syncFolder As CalendarSyncFolder, ByRef s As DBSession)
            Dim userKeyParam As Long = syncFolder.CMFolderKey - 1000000000
            If userKey = userKeyParam Then      'if current user, user always has full rights
                syncFolder.canView = True
                syncFolder.canEdit = True
            Else
                If s.Right("viewOtherActivities") Then
                    With d
                        .RemoveParameters()
                        .AddParameter("@UserKey", userKey)
                        .AddParameter("@FolderUserKey", userKeyParam)
                        .AddParameter("@CanView", SqlDbType.TinyInt, ParameterDirection.Output)
                        .AddParameter("@CanEdit", SqlDbType.TinyInt, ParameterDirection.Output)
                        .ExecNonQuery("spCalendarManagerGetActivityFolderRights")
                        syncFolder.canView = u.OverrideNull(.GetParameterValue("@CanView"), 0) = 1
                        syncFolder.canEdit = u.OverrideNull(.GetParameterValue("@CanEdit"), 0) = 1
                    End With
                End If
            End If
        End Sub

        ''' <summary>
        ''' Picks a folder color from the session string CalendarColors, with pairs separated by |
        ''' and key and color joined by *. Example: "12*red|15*" gives red for folder 12, the
        ''' default for folder 15 because its color part is blank, and the default for any other
        ''' key. An empty session string returns DefaultCalendarColor at once.
        ''' </summary>
        Private Function getFolderColor(ByVal CMFolderKey As Long, ByRef s As DBSession) As String
            Dim calendarColors As String = u.OverrideBlank(s.Session("CalendarColors"))
            Dim defaultCalendarColor As String = u.OverrideBlank(s.Session("DefaultCalendarColor"))
            If calendarColors.Length = 0 Then
                Return defaultCalendarColor
            Else
                Dim colorPairs As String() = calendarColors.Split("|")
                Dim colorPair As String()
                Dim lngCMFolderKey As Long
                Dim folderColor As String
                For x As Integer = 0 To colorPairs.Length - 1
                    lngCMFolderKey = 0
                    If u.OverrideBlank(colorPairs(x)).Length > 0 Then
                        colorPair = colorPairs(x).Split("*")
                        ' A piece that does not split into exactly two parts is not taken as a
                        ' pair and leaves lngCMFolderKey at 0 for that round.
                        If colorPair.Length = 2 Then
                            ' The key text is converted to Long implicitly, so a non-numeric key
                            ' throws InvalidCastException.
                            lngCMFolderKey = colorPair(0)
                            folderColor = colorPair(1)
                        End If
                    End If
                    'If not match found - default calendar color used
                    If lngCMFolderKey = CMFolderKey Then
                        ' The first pair whose key matches ends the search; a matching pair with a
                        ' blank color gives the default rather than continuing to later pairs.
                        If u.OverrideBlank(folderColor).Length > 0 Then
                            Return folderColor
                        Else
                            Return defaultCalendarColor
                        End If
                    End If
                Next
                Return defaultCalendarColor
            End If
        End Function

        ''' <summary>
        ''' Lists the calendar folders available to a user through CalendarManager and returns the
        ''' table named table from the response; -1 stands for the instance's user.
        ''' </summary>
        Public Function getAvailableFolders(Optional ByVal requestedUserKey As Long = -1, Optional ByVal includeOtherUserCalendars As Boolean = True) As DataTable
            Dim userCalendarOnly As Short = u.DBBoolValue(includeOtherUserCalendars)
            Dim rsp As ASObject
            If requestedUserKey = -1 Then
                requestedUserKey = userKey
            End If
            With ro
                .clearParams()
                .addParam("includeOtherUserCalendars", u.BoolToDB(includeOtherUserCalendars))
                .addParam("entityKey", requestedUserKey)
            End With
            rsp = calMgr.getAvailableCalendarList(ro)
            Return RemoteObjectRequest.getDataTable(rsp, "table")
        End Function

        ''' <summary>
        ''' Saves every parsed ICS event onto syncEvent, then for each exception date of that event
        ''' that has no child row yet, saves a deleted child row so that date drops out of the
        ''' series. It returns True whatever the individual saves return.
        ''' </summary>
        Public Function updateEventFromICSParser(ByVal events As System.Array, ByRef syncEvent As CalendarSyncEvent, ByRef s As DBSession) As Boolean
            Dim eventProp As icsParserEventProperties
            For x As Integer = 0 To events.Length - 1
                eventProp = New icsParserEventProperties(events(x), icsParser.PARSER_COMPONENT.DDAY, Me.timeZoneIndex)
                updateEvent(eventProp, syncEvent, s)        'parent or single event
                With eventProp
                    If Not .exDateList Is Nothing AndAlso .exDateList.Length > 0 Then
                        Dim exDateList As System.Array = .exDateList
                        Dim childrrenEvent As DataRow
                        Dim eventLength As Long

                        For y As Integer = 0 To exDateList.Length - 1
                            ' Existing children for a date are left alone; only missing ones are
                            ' created.
                            childrrenEvent = calMgr.getCalendarByParentOriginalStart(syncEvent.calendarKey, exDateList(y))
                            If childrrenEvent Is Nothing Then   'create new event - only pertinent fields
                                ' eventProp itself is changed and reused, so later dates in this
                                ' loop also carry recurring 0 and deleted 1. Example: a
                                ' 09:00-10:00 parent and an exception on the 14th at 09:00 give
                                ' eventLength 60, eventStart the 14th 09:00 and eventEnd 10:00;
                                ' the next date keeps 60 minutes because start and end moved
                                ' together.
                                .recurring = 0
                                .deleted = 1
                                .originalStart = exDateList(y)
                                eventLength = DateDiff(DateInterval.Minute, .eventStart, .eventEnd)
                                .eventStart = CDate(.originalStart)
                                .eventEnd = .eventStart.AddMinutes(eventLength)
                                ' With originalStart now set, updateEvent writes CalendarKey 0 and
                                ' ParentKey as the parent's key, so this saves a new child row.
                                updateEvent(eventProp, syncEvent, s)
                            End If
                        Next
                    End If
                End With
            Next
            Return True
        End Function

        ''' <summary>
        ''' Copies parsed ICS values into syncEvent.eventData and saves it through CalendarManager
        ''' with the attendee list. Returns False when eventProperties is Nothing (nothing is saved)
        ''' or the response has errors. After a save, sources other than Google and Exchange also
        ''' store the ICS sequence, and a session whose SendNotifications value is 0 triggers an
        ''' email. eventProperties is changed as well: long text is cut and blockOutOnSchedule may
        ''' be set.
        ''' </summary>
        Public Function updateEvent(ByRef eventProperties As icsParserEventProperties, ByRef syncEvent As CalendarSyncEvent, Optional ByRef s As DBSession = Nothing, Optional ByRef reSetSentFlags As Boolean = True) As Boolean
            Dim data As ASObject = syncEvent.eventData
            Dim iResponse As ASObject
            Dim hasDateUpdate As Boolean = False
            Dim attendees As ArrayList

            With data
                ' The event's current actual folder is kept as OriginalCMFolderKey before the
                ' Nothing check, so it is written even when nothing is saved.
                .Item("OriginalCMFolderKey") = u.OverrideBlank(.Item("ActualFolderKey"), 0, "")
                If Not eventProperties Is Nothing Then
                    With eventProperties
                        ' A set originalStart marks a recurrence exception, saved as a new child
                        ' row under syncEvent's key with its own deleted flag; otherwise the
                        ' parent row is updated in place and OriginalStart and ParentKey are
                        ' cleared.
                        If Not .originalStart Is Nothing Then
                            data.Item("CalendarKey") = 0                                'new row
                            data.Item("OriginalStart") = .originalStart
                            data.Item("ParentKey") = syncEvent.calendarKey
                            data.Item("Deleted") = .deleted
                        Else
                            data.Item("CalendarKey") = syncEvent.calendarKey
                            data.Item("OriginalStart") = Nothing
                            data.Item("ParentKey") = Nothing
                        End If
                        data.Item("Private") = eventProperties.isPrivate
                        ' The new times are compared with the loaded EventStart and EventEnd but
                        ' written to DBEventStart and DBEventEnd; a difference sets hasDateUpdate,
                        ' which later resets attendee responses.
                        If data.Item("EventStart") <> eventProperties.eventStart Or data.Item("EventEnd") <> eventProperties.eventEnd Then
                            hasDateUpdate = True
                        End If
                        data.Item("DBEventStart") = eventProperties.eventStart
                        data.Item("DBEventEnd") = eventProperties.eventEnd
                        data.Item("AllDayEvent") = eventProperties.allDay
                        ' required logic to block out time to make this calendar work properly on the scheduler.
                        ' When block out showing as busy or out of office
                        If Not u.OverrideBlank(data.Item("ShowTimeAs"), 0, "") = eventProperties.showTimeAs Then
                            ' Only a changed ShowTimeAs touches the block-out flag, so with
                            ' ShowTimeAs unchanged BlockOutOnSchedule keeps its stored value; a
                            ' change to a value other than 3 or 4 writes the parsed
                            ' blockOutOnSchedule as it stands.
                            If eventProperties.showTimeAs = 3 Or eventProperties.showTimeAs = 4 Then
                                eventProperties.blockOutOnSchedule = 1
                            End If
                            data.Item("BlockOutOnSchedule") = eventProperties.blockOutOnSchedule
                            data.Item("ShowTimeAs") = eventProperties.showTimeAs
                        End If

                        ' Location and subject are cut to 100 characters and description to 4000,
                        ' in both data and eventProperties. Example: a 130-character subject keeps
                        ' its first 100 characters.
                        If eventProperties.location.Length > 100 Then
                            eventProperties.location = eventProperties.location.Substring(0, 100)
                        End If
                        data.Item("Location") = eventProperties.location
                        If eventProperties.subject.Length > 100 Then
                            eventProperties.subject = eventProperties.subject.Substring(0, 100)
                        End If
                        data.Item("Subject") = eventProperties.subject
                        If eventProperties.description.Length > 4000 Then
                            eventProperties.description = eventProperties.description.Substring(0, 4000)
                        End If
                        data.Item("Description") = eventProperties.description
                        data.Item("ReminderAction") = eventProperties.reminderAction
                        data.Item("ReminderTime") = eventProperties.reminderTime
                        data.Item("Description") = eventProperties.description
                        ' Recurrence fields are written only when recurring is 1; for a
                        ' non-recurring event they keep whatever eventData already held.
                        data.Item("Recurring") = eventProperties.recurring
                        If eventProperties.recurring = 1 Then
                            data.Item("Freq") = eventProperties.freq
                            data.Item("RecurringEndType") = eventProperties.recurringEndType
                            data.Item("RecurringEndDate") = eventProperties.recurringEndDate
                            data.Item("RecurringCount") = eventProperties.recurringCount
                            data.Item("Interval") = eventProperties.interval
                            data.Item("Su") = eventProperties.su
                            data.Item("Mo") = eventProperties.mo
                            data.Item("Tu") = eventProperties.tu
                            data.Item("We") = eventProperties.we
                            data.Item("Th") = eventProperties.th
                            data.Item("Fr") = eventProperties.fr
                            data.Item("Sa") = eventProperties.sa
                            data.Item("ByMonth") = eventProperties.byMonth
                            data.Item("ByMonthDay") = eventProperties.byMonthDay
                            data.Item("BySetPos") = eventProperties.bySetPos
                        End If

                    End With
                    ' Update event attendees 
                    attendees = New ArrayList(syncEvent.attendeesArray)

                    ' Only CalDAV merges the ICS attendee emails into the list; other sources save
                    ' the attendees syncEvent already had, copied into a new ArrayList.
                    If application = "CalDAV" Then
                        ' merge event properties attendees into attendees
                        updateAttendeesFromEventProperties(eventProperties, attendees)
                    End If

                    ' if start/end has changed, clear all attendee refresh flags 
                    If hasDateUpdate And reSetSentFlags Then
                        ' Responses are reset only when start or end changed and the caller did
                        ' not turn reSetSentFlags off.
                        clearAttendeeSentFlags(attendees)
                    End If

                    ' Notifications are requested on every save, and the UID travels beside the
                    ' event data rather than inside it.
                    With ro
                        .clearParams()
                        .addParam("event", data)
                        .addParam("eventDirty", True)
                        .addParam("application", application)
                        .addParam("sendNotifications", True)
                        .addParam("attendees", attendees.ToArray())
                        .addParam("UID", syncEvent.UID)
                    End With
                    iResponse = calMgr.updateEvent(ro)

                    ' An error response returns False before the sequence or email steps run.
                    If RemoteObjectRequest.responseErrorsExist(iResponse) Then
                        Return False
                    Else
                        If Not iResponse Is Nothing Then
                            ' Google and Exchange saves skip the sequence write; every other
                            ' source stores the parsed sequence on the calendar key the save
                            ' returned.
                            If application = "Google" Or application = "Exchange" Then

                            Else
                                ' The key is read from the response, so for a new child row it is
                                ' the key just created rather than syncEvent's own.
                                Dim calendarKey As Long = u.OverrideBlank(iResponse.Item("calendarKey"), 0, "")
                                d.RemoveParameters()
                                d.AddParameter("@CalendarKey", calendarKey)
                                d.AddParameter("@Sequence", eventProperties.sequence)
                                d.ExecNonQuery("sptCalendarUpdateSequence")
                            End If

                            ' If this were an actual calendar event and it is being updated by a remote calendar system.
                            If Not s Is Nothing Then If s.Session("SendNotifications", 2) = 0 Then calMgr.sendEmail(data, False, False, Nothing, False)
                        End If
                        ' True is returned whenever there are no errors, even if the response
                        ' itself is Nothing.
                        Return True
                    End If
                Else
                    ' No properties means nothing is saved; only OriginalCMFolderKey was written
                    ' to data.
                    Return False
                End If
            End With
        End Function

        ''' <summary>
        ''' Inserts only the first parsed event; an empty events array throws.
        ''' </summary>
        Public Function insertEventFromICSParser(ByVal parser As icsParser, ByVal CMFolderKey As Long, ByVal UID As String) As Boolean
            Dim eventProp As icsParserEventProperties
            eventProp = New icsParserEventProperties(parser.events(0), icsParser.PARSER_COMPONENT.DDAY, Me.timeZoneIndex)
            Return insertEvent(eventProp, CMFolderKey, UID)
        End Function

        ''' <summary>
        ''' Builds a new event row from parsed ICS values in CMFolderKey, with this user as
        ''' organizer, and saves it through CalendarManager. On success the new calendar key is
        ''' written back to eventProperties.applicationItemKey; on error False is returned and
        ''' nothing is written back.
        ''' </summary>
        Public Function insertEvent(ByRef eventProperties As icsParserEventProperties, ByVal CMFolderKey As Long, Optional ByVal UID As String = "") As Boolean
            Dim data As New ASObject
            Dim attendees As Array
            Dim alAttendees As New ArrayList
            Dim alAttendeeRecord As New ASObject
            ' The organizer record starts the list and carries the parsed attendeeStatus.
            alAttendeeRecord("Entity") = "Organizer"
            alAttendeeRecord("EntityKey") = userKey
            alAttendeeRecord("Status") = eventProperties.attendeeStatus
            alAttendees.Add(alAttendeeRecord)

            With eventProperties
                ' CalDAV adds matching users from the ICS emails to the organizer record; Exchange
                ' reuses existingAttendees when the event has a parent key above 0; every other
                ' case saves the organizer alone.
                Select Case application
                    Case "CalDAV"
                        updateAttendeesFromEventProperties(eventProperties, alAttendees)
                        attendees = alAttendees.ToArray
                    Case "Exchange"
                        If u.OverrideBlank(.parentApplicationItemKey, 0, "") > 0 Then
                            attendees = .existingAttendees
                        Else
                            attendees = alAttendees.ToArray
                        End If
                    Case Else
                        attendees = alAttendees.ToArray
                End Select

                ' Without originalStart this is a series or single event: CalendarKey takes
                ' applicationItemKey and OriginalStart ends up as the event start, the Nothing two
                ' lines earlier being overwritten. With originalStart it becomes a child row keyed
                ' 0 under parentApplicationItemKey.
                If .originalStart Is Nothing Then
                    data("CalendarKey") = .applicationItemKey
                    data("OriginalStart") = Nothing          'will be set by sp
                    data("ParentKey") = Nothing
                    data("OriginalStart") = .eventStart          'will be set by sp
                Else
                    data("CalendarKey") = 0                                'new row
                    data("OriginalStart") = .originalStart
                    data("ParentKey") = .parentApplicationItemKey
                    data("Deleted") = .deleted
                End If
                data("Private") = eventProperties.isPrivate
                data("CompanyKey") = companyKey
                data("DBEventStart") = .eventStart
                data("DBEventEnd") = .eventEnd
                data("AllDayEvent") = eventProperties.allDay
                data("Location") = .location
                data("Subject") = .subject
                data("Description") = .description
                data("ReminderAction") = .reminderAction
                data("ReminderTime") = .reminderTime
                data("Description") = .description
                data("Recurring") = eventProperties.recurring

                If eventProperties.recurring = 1 Then
                    data("Freq") = eventProperties.freq
                    data("RecurringEndType") = eventProperties.recurringEndType
                    data("RecurringEndDate") = eventProperties.recurringEndDate
                    data("RecurringCount") = eventProperties.recurringCount
                    data("Interval") = eventProperties.interval
                    data("Su") = eventProperties.su
                    data("Mo") = eventProperties.mo
                    data("Tu") = eventProperties.tu
                    data("We") = eventProperties.we
                    data("Th") = eventProperties.th
                    data("Fr") = eventProperties.fr
                    data("Sa") = eventProperties.sa
                    data("ByMonth") = eventProperties.byMonth
                    data("ByMonthDay") = eventProperties.byMonthDay
                    data("BySetPos") = eventProperties.bySetPos
                End If

                ' required logic to block out time to make this calendar work properly on the scheduler.
                ' When block out showing as busy or out of office
                If .showTimeAs = 3 Or .showTimeAs = 4 Then
                    ' Unlike updateEvent, this runs on every insert, so a parsed showTimeAs of 3
                    ' or 4 sets the flag whatever was parsed for it.
                    .blockOutOnSchedule = 1
                End If
                data("BlockOutOnSchedule") = .blockOutOnSchedule
                data("ShowTimeAs") = .showTimeAs
                data("OrganizerKey") = userKey
                data("OriginalEnd") = .eventEnd       'will be set by sp
                data("ActualFolderKey") = CMFolderKey
                ' Reads ActualFolderKey back from data, so OriginalCMFolderKey equals CMFolderKey
                ' for a new event.
                data("OriginalCMFolderKey") = u.OverrideBlank(data.Item("ActualFolderKey"), 0, "")
                ' UserFolderKey is sent only when the parsed properties carry a folder above 0.
                If .userCMFolderKey > 0 Then
                    data.Item("UserFolderKey") = .userCMFolderKey
                End If
            End With

            ' The insert uses its own CalendarManager and request objects, not the instance's
            ' calMgr and ro.
            Dim calMgr As New CalendarManager
            Dim ro As New RemoteObjectRequest(companyKey, userKey)

            With ro
                .clearParams()
                .addParam("event", data)
                .addParam("eventDirty", True)
                .addParam("application", application)
                .addParam("sendNotifications", True)
                .addParam("attendees", attendees)
                .addParam("UID", UID)
                ' Reminder-time errors are ignored for inserts; updateEvent does not send this
                ' flag.
                .addParam("ignoreReminderTimeError", True)
            End With

            Dim result As ASObject = calMgr.updateEvent(ro)
            If RemoteObjectRequest.responseErrorsExist(result) Then
                Return False
            Else
                ' The returned key lets the caller find the new row, for example to use it as a
                ' parent key.
                eventProperties.applicationItemKey = u.OverrideBlank(result.Item("calendarKey"), 0, "")
                Return True
            End If
        End Function


        ''' <summary>
        ''' Saves each parsed ICS event onto the activity in turn and returns True whatever
        ''' updateActivity returns; exception dates are not handled for activities.
        ''' </summary>
        Public Function updateActivityFromICSParser(ByVal events As System.Array, ByRef syncEvent As CalendarSyncEvent) As Boolean
            Dim eventProp As icsParserEventProperties
            For x As Integer = 0 To events.Length - 1
                eventProp = New icsParserEventProperties(events(x), icsParser.PARSER_COMPONENT.DDAY, Me.timeZoneIndex)
                updateActivity(eventProp, syncEvent)        'parent or single event
            Next
            Return True
        End Function

        ''' <summary>
        ''' Copies parsed ICS values into the activity's data, saves it through ActivityBase, stores
        ''' the parsed sequence and links attendees by email. Returns False when eventProperties is
        ''' Nothing or the save reports errors, True otherwise.
        ''' </summary>
        Public Function updateActivity(ByRef eventProperties As icsParserEventProperties, ByRef syncEvent As CalendarSyncEvent) As Boolean
            Dim data As ASObject = syncEvent.eventData

            With data
                If Not eventProperties Is Nothing Then
                    With eventProperties
                        ' All-day activities keep only the date and clear both times; timed ones
                        ' convert start and end with the activity's own TimeZoneIndex from its
                        ' data, not the instance zone that insertActivity uses.
                        If .allDay Then
                            data.Item("ActivityDate") = .eventStart
                            data.Item("StartTime") = Nothing   'new row
                            data.Item("EndTime") = Nothing
                        Else
                            data.Item("ActivityDate") = .eventStart
                            data.Item("StartTime") = u.ToLocalTime(.eventStart, u.OverrideBlank(data.Item("TimeZoneIndex"), 0, ""))
                            data.Item("EndTime") = u.ToLocalTime(.eventEnd, u.OverrideBlank(data.Item("TimeZoneIndex"), 0, ""))
                        End If

                        data.Item("Subject") = .subject
                        data.Item("Notes") = .description
                        data.Item("ReminderMinutes") = .reminderTime
                    End With

                    With ro
                        .clearParams()
                        .addParam("activity", data)
                        .addParam("UID", syncEvent.UID)
                    End With
                    Dim iResponse As ASObject = (New ActivityBase).update(ro)
                    If RemoteObjectRequest.responseErrorsExist(iResponse) Then
                        Return False
                    Else
                        If Not iResponse Is Nothing Then
                            'not sent as notifications (nor ics attachment) for activities)
                            d.RemoveParameters()
                            ' syncEvent.calendarKey holds the activity key for activities, the
                            ' same value deleteActivity sends as ActivityKey.
                            d.AddParameter("@ActivityKey", syncEvent.calendarKey)
                            d.AddParameter("@Sequence", eventProperties.sequence)
                            d.ExecNonQuery("sptActivityUpdateSequence")
                        End If

                        With eventProperties
                            Dim attendees As Array = .attendees
                            ' Each nonblank attendee email is looked up among this company's
                            ' users; a found user with a key above 0 is linked to the activity
                            ' with the insert action, and unknown emails are skipped.
                            If attendees.Length > 0 Then
                                Dim email As String
                                Dim dr As DataRow
                                Dim lngUserkey As Long
                                For x As Integer = 0 To attendees.Length - 1
                                    email = u.OverrideBlank(attendees(x))

                                    If email.Length > 0 Then
                                        d.RemoveParameters()
                                        d.AddParameter("@Email", email)
                                        d.AddParameter("@CompanyKey", companyKey)
                                        dr = d.ExecuteDataRow("sptUserGetByEmail")
                                        If d.Populated Then
                                            lngUserkey = u.OverrideNull(dr("UserKey"), 0)
                                            If lngUserkey > 0 Then
                                                d.RemoveParameters()
                                                d.AddParameter("@ActivityKey", syncEvent.calendarKey)
                                                d.AddParameter("@UserKey", lngUserkey)
                                                d.AddParameter("@UserLeadKey", DBNull.Value)
                                                d.AddParameter("@Action", "insert")
                                                d.ExecNonQuery("sptActivityEmailUpdate")
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End With

                        Return True
                    End If
                End If
            End With
            ' Reached only when eventProperties is Nothing.
            Return False
        End Function

        ''' <summary>
        ''' Inserts only the first parsed event as an activity assigned to assignedUserKey; an empty
        ''' events array throws.
        ''' </summary>
        Public Function insertActivityFromICSParser(ByVal parser As icsParser, ByVal assignedUserKey As Long, ByVal UID As String) As Boolean
            Dim eventProp As icsParserEventProperties
            eventProp = New icsParserEventProperties(parser.events(0), icsParser.PARSER_COMPONENT.DDAY, Me.timeZoneIndex)
            Return insertActivity(eventProp, assignedUserKey, UID)
        End Function

        ''' <summary>
        ''' As in updateActivity, start and end are stored in local time (the user's zone). The UID
        ''' is written by a direct UPDATE after the save, keyed by the ActivityKey the save
        ''' returned.
        ''' </summary>
        Public Function insertActivity(ByRef eventProperties As icsParserEventProperties, ByVal assignedUserKey As Long, Optional ByVal UID As String = "") As Boolean
            Dim data As New ASObject

            With eventProperties
                If .allDay Then
                    data("ActivityDate") = .eventStart
                    data("StartTime") = Nothing   'new row
                    data("EndTime") = Nothing

                Else
                    data("ActivityDate") = .eventStart
                    ' Timed activities convert with the instance's timeZoneIndex, since the new
                    ' data has no TimeZoneIndex entry to read.
                    data("StartTime") = u.ToLocalTime(.eventStart, Me.timeZoneIndex)
                    data("EndTime") = u.ToLocalTime(.eventEnd, Me.timeZoneIndex)
                End If

                data("Subject") = .subject
                data("ReminderMinutes") = .reminderTime
                data("CompanyKey") = companyKey
                data("OriginatorUserKey") = userKey
                data("AssignedUserKey") = assignedUserKey
            End With

            With ro
                .clearParams()
                .addParam("activity", data)
                .addParam("UID", UID)
            End With
            ' A failed save can surface either as an exception from ActivityBase or as errors in
            ' the response; only the latter is turned into False here.
            Dim result As ASObject = (New ActivityBase).update(ro)            'throws error if validation fails
            If RemoteObjectRequest.responseErrorsExist(result) Then
                Return False
            Else
                ' The new key is read from the response's data.ActivityKey and used for both the
                ' attendee links and the UID update that follow.
                Dim activityKey As Long = u.OverrideBlank(result.Item("data")("ActivityKey"), 0, "")

                'add attendees
                With eventProperties
                    Dim attendees As Array = .attendees
                    ' Same email-to-user linking as updateActivity, against the newly created
                    ' activity key.
                    If attendees.Length > 0 Then
                        Dim email As String
                        Dim dr As DataRow
                        Dim lngUserkey As Long
                        For x As Integer = 0 To attendees.Length - 1
                            email = u.OverrideBlank(attendees(x))

                            If email.Length > 0 Then
                                d.RemoveParameters()
                                d.AddParameter("@Email", email)
                                d.AddParameter("@CompanyKey", companyKey)
                                dr = d.ExecuteDataRow("sptUserGetByEmail")
                                If d.Populated Then
                                    lngUserkey = u.OverrideNull(dr("UserKey"), 0)
                                    If lngUserkey > 0 Then
                                        d.RemoveParameters()
                                        d.AddParameter("@ActivityKey", activityKey)
                                        d.AddParameter("@UserKey", lngUserkey)
                                        d.AddParameter("@UserLeadKey", DBNull.Value)
                                        d.AddParameter("@Action", "insert")
                                        d.ExecNonQuery("sptActivityEmailUpdate")
                                    End If
                                End If
                            End If
                        Next
                    End If
                End With

                'Add UID

                Dim sql As String = "UPDATE tActivity SET UID = @UID WHERE ActivityKey = @ActivityKey"
                d.RemoveParameters()
                d.AddParameter("@UID", UID)
                d.AddParameter("@ActivityKey", activityKey)
                d.ExecNonQuery(CommandType.Text, sql, False)

                ' applicationItemKey is read from the top level of the response, while activityKey
                ' above came from its data entry.
                eventProperties.applicationItemKey = u.OverrideBlank(result.Item("ActivityKey"), 0, "")

                Return True
            End If
        End Function


        ''' <summary>
        ''' Deletes a calendar event, or for a subscriber only detaches it. Unless forceDelete is
        ''' set, an event seen through a folder other than its actual folder is not deleted: if
        ''' public, this user's attendee row is moved to folder 0, and either way True is returned.
        ''' Otherwise CalendarManager deletes it with deleteRecurring passed through, and errors
        ''' return False.
        ''' </summary>
        Public Function deleteEvent(ByRef syncEvent As CalendarSyncEvent, Optional deleteRecurring As Boolean = False, Optional ByVal forceDelete As Boolean = False) As Boolean
            If Not forceDelete Then
                If Not syncEvent.actualFolderKey = syncEvent.userCMFolderKey Then
                    'only organizers can delete event
                    If syncEvent.isPublic Then  'if private - the reqeust to view event does onthe fly subscriptions do not include private events
                        d.RemoveParameters()
                        ' Only the current user's Attendee row for this event in their folder is
                        ' changed; the keys are numbers written into the text with ToString.
                        d.ExecNonQuery(CommandType.Text, "UPDATE tCalendarAttendee SET CMFolderKey = 0 WHERE CMFolderKey = " & syncEvent.userCMFolderKey.ToString & " AND CalendarKey = " & syncEvent.calendarKey.ToString & " AND EntityKey =" & userKey.ToString & " AND Entity = 'Attendee'", False)
                    End If
                    Return True
                End If
            End If

            ' A new CalendarManager is created here, while the shared ro carries the parameters.
            Dim calMgr As New CalendarManager

            With ro
                .clearParams()
                .addParam("calendarKey", syncEvent.calendarKey)
                .addParam("event", syncEvent.eventData)
                .addParam("application", application)
                .addParam("deleteRecurring", deleteRecurring)
            End With

            Dim result As ASObject = calMgr.deleteEvent(ro)
            If RemoteObjectRequest.responseErrorsExist(result) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Deletes an activity through ActivityBase, using syncEvent.calendarKey as the activity
        ''' key; errors give False.
        ''' </summary>
        Public Function deleteActivity(ByRef syncEvent As CalendarSyncEvent) As Boolean
            Dim result As ASObject
            With ro
                .clearParams()
                .addParam("ActivityKey", syncEvent.calendarKey)
            End With

            result = (New ActivityBase).delete(ro)
            If RemoteObjectRequest.responseErrorsExist(result) Then
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Merges the ICS attendee emails into the saved attendee list. Existing attendees whose
        ''' entity key is not matched by any email are removed, new emails belonging to users of
        ''' this company are added with status 1, and organizers are never removed. The list passed
        ''' in is changed in place.
        ''' </summary>
        Private Sub updateAttendeesFromEventProperties(ByVal eventProperties As icsParserEventProperties, ByRef attendees As ArrayList)
            Try
                Dim htAttendees As New Collections.Hashtable '(of userKey, FlagToRemoveFromAttendeesList) - individual attendees are under the event key remote array - not nested below another structure. 
                Dim htPotentialAttendees As New Collections.Hashtable  '(of email, entityKey)
                ' First pass: each organizer key is flagged 1 (keep) and each attendee key 0 (drop
                ' unless matched), and the first entity key seen for each email is recorded;
                ' records of other entities are ignored.
                For Each obj As ASObject In attendees
                    Dim entity As String = u.OverrideBlank(obj.Item("Entity"))
                    If entity = "Organizer" Or entity = "Attendee" Then
                        ' When a key appears as both organizer and attendee, the first record seen
                        ' sets its flag.
                        Dim entityKey As Long = u.OverrideBlank(obj.Item("EntityKey"), 0, "")
                        If Not htAttendees.Contains(entityKey.ToString) Then
                            If entity = "Organizer" Then
                                htAttendees.Add(entityKey.ToString, 1)
                            Else
                                htAttendees.Add(entityKey.ToString, 0)
                            End If
                        End If

                        Dim email As String = u.OverrideBlank(obj.Item("Email"))
                        If email.Length > 0 Then
                            If Not htPotentialAttendees.Contains(email) Then
                                htPotentialAttendees.Add(email, entityKey)
                            End If
                        End If
                    End If
                Next

                ' Second pass over the ICS emails: a known email flags its key 1, and an unknown
                ' one is looked up among users.
                Dim emails As System.Array
                emails = eventProperties.attendees
                For x As Integer = 0 To emails.Length - 1
                    Dim email As String = u.OverrideBlank(emails(x))
                    If email.Length > 0 Then
                        ' The prefix is found case-insensitively and the first seven characters
                        ' are dropped, so MAILTO: followed by an address keeps only the address.
                        ' Lookup in htPotentialAttendees is by exact string, so a case difference
                        ' takes the database route.
                        If email.ToUpper.IndexOf("MAILTO:") >= 0 Then
                            email = email.Substring(7)
                        End If
                        If htPotentialAttendees.Contains(email) Then
                            'will be removed from attendees record as found in current attendees record
                            htAttendees.Item(htPotentialAttendees.Item(email).ToString) = 1
                        Else
                            Dim newUserKey As Long
                            Dim userFound As Boolean
                            Dim alAttendeeRecord As ASObject
                            d.RemoveParameters()
                            d.AddParameter("@Email", email)
                            d.AddParameter("@CompanyKey", companyKey)

                            Dim sr As DataView = d.ExecuteDataView("sptUserGetByEmail")
                            If d.Populated Then
                                userFound = False
                                ' A user of this company is preferred; failing that, a row whose
                                ' OwnerCompanyKey is this company is used. Only the first row of
                                ' each filter is taken, and a key already in the list is not added
                                ' twice.
                                sr.RowFilter = "CompanyKey = " & companyKey.ToString
                                If sr.Count > 0 Then
                                    newUserKey = u.OverrideNull(sr.Item(0).Item("UserKey"), 0)
                                    If newUserKey > 0 Then
                                        If Not htAttendees.Contains(newUserKey.ToString) Then
                                            alAttendeeRecord = New ASObject
                                            alAttendeeRecord("Entity") = "Attendee"
                                            alAttendeeRecord("EntityKey") = newUserKey
                                            alAttendeeRecord("Status") = 1              'needs Action
                                            attendees.Add(alAttendeeRecord)
                                            htAttendees.Add(newUserKey.ToString, 1)
                                            userFound = True
                                        End If
                                    End If
                                End If

                                If Not userFound Then
                                    sr.RowFilter = "OwnerCompanyKey = " & companyKey.ToString
                                    If sr.Count > 0 Then
                                        newUserKey = u.OverrideNull(sr.Item(0).Item("UserKey"), 0)
                                        If newUserKey > 0 Then
                                            If Not htAttendees.Contains(newUserKey.ToString) Then
                                                alAttendeeRecord = New ASObject
                                                alAttendeeRecord("Entity") = "Attendee"
                                                alAttendeeRecord("EntityKey") = newUserKey
                                                alAttendeeRecord("Status") = 1              'needs Action
                                                attendees.Add(alAttendeeRecord)
                                                htAttendees.Add(newUserKey.ToString, 1)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                'now remove existing attendees; if not identified as an attendee
                Dim htRemoveRecord As New Collections.Hashtable
                ' Third pass: attendee records whose key stayed at flag 0 are collected here and
                ' removed afterwards, because an ArrayList cannot be changed while For Each is
                ' enumerating it.
                For Each alAttendeeRecord As ASObject In attendees
                    Dim entity As String = u.OverrideBlank(alAttendeeRecord.Item("Entity"))
                    If entity = "Attendee" Then
                        Dim entityKey As Long = u.OverrideBlank(alAttendeeRecord.Item("EntityKey"), 0, "")
                        If htAttendees.Contains(entityKey.ToString) Then
                            'Remove attendee
                            If htAttendees.Item(entityKey.ToString) = 0 Then
                                htRemoveRecord.Add(entityKey.ToString, alAttendeeRecord)
                            End If
                        End If
                    End If
                Next

                ' Records are removed by reference, so each collected ASObject leaves the list
                ' once.
                For Each de As DictionaryEntry In htRemoveRecord
                    attendees.Remove(de.Value)
                Next
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Resets attendee responses after a date change. Example: an attendee at status 2 goes to
        ''' 1 and gets DisplaySent 0; any record at status 3, organizer included, goes to 1; an
        ''' organizer at status 2 stays at 2.
        ''' </summary>
        Private Sub clearAttendeeSentFlags(ByRef alAttendees As ArrayList)
            Dim o As ASObject
            For x As Int16 = 0 To alAttendees.Count - 1
                o = alAttendees(x)
                If Not u.OverrideBlank(o.Item("Entity")) = "Organizer" Then
                    If u.OverrideBlank(o.Item("Status"), 1, "") = 2 Then
                        o.Item("Status") = 1
                    End If
                    o.Item("DisplaySent") = 0
                End If

                If u.OverrideBlank(o.Item("Status"), 1, "") = 3 Then
                    o.Item("Status") = 1
                End If

            Next
        End Sub


    End Class

End Namespace

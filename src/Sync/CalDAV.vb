Imports System.IO
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Sync
    ''' <summary>
    ''' The CalDAV server for calendar clients, under the first "/caldav" of the path:
    '''   /caldav/                           the signed-in user: its principal and calendar home
    '''   /caldav/{UserID}/                  a calendar home: the calendars the user may see (by key), and the
    '''                                      user's activities, tasks and forms
    '''   /caldav/{UserID}/{calendar}/       a calendar: its key, the owner's folder name, or activities, tasks, forms
    '''   /caldav/{UserID}/{calendar}/{UID}.ics   one event with its exceptions (activities, tasks and forms
    '''                                      are named by their key; a new activity may be named by its UID)
    ''' The user signs in with HTTP Digest, checked against the user's row. Both WJRequestModule and
    ''' WJHttpHandler hand requests here, so processRequest ends the response itself.
    ''' </summary>
    Public Class CalDAV
        ''' <summary>
        ''' Each value is the HTTP status number written directly to Response.StatusCode.
        ''' </summary>
        Private Enum StatusCodes
            MULTISTATUS = 207
            BAD_REQUEST = 400
            UNAUTHORIZED = 401
            NOT_FOUND = 404
            FORBIDDEN = 403
            INTERNAL_SERVER_ERROR = 500
            METHOD_NOT_ALLOWED = 405
            NO_CONTENT = 204
            CREATED = 201
            OK = 200
        End Enum

        ''' <summary>
        ''' These are the bases of the activities, tasks and forms pseudo-calendars. The owner's
        ''' user key is added to a base, so the tasks calendar of user 42 has key 2000000042. Strict
        ''' "&gt;" comparisons against the bases tell the kinds apart, and any key below
        ''' ACTIVITY_FOLDER_KEY is treated as an ordinary calendar.
        ''' </summary>
        Private Const ACTIVITY_FOLDER_KEY As Long = 1000000000
        Private Const TASK_FOLDER_KEY As Long = 2000000000
        Private Const FORM_FOLDER_KEY As Long = 3000000000

        ''' <summary>
        ''' Per-request state set up in processRequest and read by every helper, so an instance
        ''' handles one request at a time.
        ''' </summary>
        Private context As HttpContext
        Private u As New Utilities
        Private d As New DAL
        Private s As New DBSession
        Private cs As CalendarSync
        Private userKey As Long
        Private basePath As String
        Private parts As String()
        Private requestSource As String = ""
        Private timeZoneIndex As Integer

        ''' <summary>
        ''' The steps run in order: authenticate, load the session and time zone, build
        ''' CalendarSync, split the path, then dispatch on the HTTP method. Any exception turns into
        ''' a 500 whose body is the exception message. Response.End runs on every path, so no later
        ''' handler adds output.
        ''' </summary>
        Public Sub processRequest(ByVal context As HttpContext)
            Me.context = context
            Dim request As HttpRequest = context.Request
            Try
                Dim auth As New MacWebDAVDigestAuthentication(request.Headers("Authorization"), request.UserHostAddress, request.HttpMethod)
                If Not auth.authenticated() Then
                    ' When digest authentication fails, the response carries a new challenge with
                    ' a nonce, and the client retries with an Authorization header.
                    context.Response.AddHeader("WWW-Authenticate", "Digest realm=""CalDAV"", qop=""auth"", algorithm=MD5, nonce=""" & auth.nonceValue() & """")
                    context.Response.StatusCode = StatusCodes.UNAUTHORIZED
                Else
                    userKey = auth.userKey
                    s.Load("user", userKey)
                    ' The user's own zone, as reads and updates use it; the session's only where the user has none.
                    timeZoneIndex = u.OverrideNull(userRow("sptUserGet", "@UserKey", userKey)("TimeZoneIndex"), s.TimeZoneIndex)
                    cs = New CalendarSync(userKey, auth.companyKey, "CalDAV", timeZoneIndex)
                    ' The path is lowercased only to find the position. "/caldav" is 7 characters
                    ' long, so "/app/CalDAV/u1/12/abc.ics" gives basePath "/app/caldav/" and parts
                    ' {"u1", "12", "abc.ics"}.
                    Dim ix As Integer = request.Path.ToLower.IndexOf("/caldav")
                    basePath = request.Path.Substring(0, ix) & "/caldav/"
                    parts = request.Path.Substring(ix + 7).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim agent As String = u.OverrideBlank(request.UserAgent)
                    ' The first matching user-agent test wins, and the result is passed to ICS
                    ' generation as requestSource. An agent that matches neither test keeps the
                    ' empty source.
                    If agent.Contains("iOS") Then
                        requestSource = "iOS"
                    ElseIf agent.Contains("Mac") Then
                        requestSource = "Mac_OS"
                    End If
                    Select Case request.HttpMethod
                        Case "OPTIONS"
                            ' Advertises the DAV classes and lists the methods that the Select
                            ' below handles.
                            context.Response.AddHeader("DAV", "1, 2, calendar-access")
                            context.Response.AddHeader("Allow", "OPTIONS, PROPFIND, REPORT, GET, PUT, DELETE")
                            context.Response.StatusCode = StatusCodes.OK
                        Case "PROPFIND" : propfind()
                        Case "REPORT" : report()
                        Case "GET" : getItems()
                        Case "PUT" : putItem()
                        Case "DELETE" : deleteItem()
                        Case Else : context.Response.StatusCode = StatusCodes.METHOD_NOT_ALLOWED
                    End Select
                End If
            Catch ex As Exception
                context.Response.Clear()
                context.Response.StatusCode = StatusCodes.INTERNAL_SERVER_ERROR
                context.Response.Write(ex.Message)
            End Try
            context.Response.End()
        End Sub

        ''' <summary>
        ''' The calendar of the path: by key, tasks or forms (the owner's own, read-only), else by the
        ''' owner's folder name (activities included). Nothing when the path names none.
        ''' </summary>
        Private Function getFolder() As CalendarSyncFolder
            ' Needs both a user-id segment and a calendar segment. An unknown user id leaves
            ' ownerKey at 0.
            If parts.Length < 2 Then Return Nothing
            Dim ownerKey As Long = 0
            Dim owner As DataRow = userRow("sptUserGetByID", "@UserID", parts(0))
            If owner IsNot Nothing Then ownerKey = owner("UserKey")
            Dim folder As CalendarSyncFolder
            Select Case parts(1).ToLower
                Case "tasks", "forms"
                    ' Tasks and forms are pseudo-calendars with key equal to base plus owner key.
                    ' Only the owner may view them. They are marked as loaded, so they never give
                    ' a 404.
                    folder = New CalendarSyncFolder With {.CMFolderKey = If(parts(1).ToLower = "tasks", TASK_FOLDER_KEY, FORM_FOLDER_KEY) + ownerKey,
                        .canView = (ownerKey = userKey), .folderLoaded = True}
                Case Else
                    ' A numeric segment is read as a calendar key. Any other segment is looked up
                    ' as a folder name under the owner.
                    If u.ValidateNumber(parts(1)) Then
                        folder = cs.getFolder(CLng(parts(1)), s)
                    Else
                        folder = cs.getFolder(parts(1), ownerKey, s)
                    End If
            End Select
            ' Uses the path segment as the display name when the folder has no name of its own.
            If folder.folderName.Length = 0 Then folder.folderName = parts(1)
            ' The status is set here: 404 for an unknown calendar, 403 for one the user may not
            ' see. Callers that get Nothing simply return, leaving this status in place.
            If Not folder.folderLoaded Then
                context.Response.StatusCode = StatusCodes.NOT_FOUND
            ElseIf Not folder.canView Then
                context.Response.StatusCode = StatusCodes.FORBIDDEN
            Else
                Return folder
            End If
            Return Nothing
        End Function

        ''' <summary>The items of a calendar: series and single events (not their exceptions), or activities, tasks, forms.</summary>
        Private Function getRows(ByVal folder As CalendarSyncFolder) As DataView
            ' A very wide date range is used so that every item of the calendar is fetched.
            Dim rows As DataView = cs.getEvents(folder.CMFolderKey, #1/1/1901#, #1/1/2079#)
            If rows Is Nothing Then Return New DataView(New DataTable)
            ' Ordinary calendars list only rows without a parent. Exceptions are not separate
            ' resources; they go out inside their series through getICSTextIncludingChildren.
            If folder.CMFolderKey < ACTIVITY_FOLDER_KEY Then rows.RowFilter = "ISNULL(ParentKey, 0) = 0"
            Return rows
        End Function

        Private Function itemName(ByVal folder As CalendarSyncFolder, ByVal row As DataRowView) As String
            ' Items in ordinary calendars are named by UID; activities, tasks and forms are named
            ' by CalendarKey. This must match the lookups in getItem.
            Return u.OverrideNull(row(If(folder.CMFolderKey < ACTIVITY_FOLDER_KEY, "UID", "CalendarKey")))
        End Function

        ''' <summary>The item of that name: an event by UID in the calendar, else the activity, task or form by key.</summary>
        Private Function getItem(ByVal folder As CalendarSyncFolder, ByVal name As String) As CalendarSyncEvent
            ' The bases are checked from highest to lowest, because a form key is also above the
            ' task and activity bases. Val of a non-numeric name gives 0.
            If folder.CMFolderKey > FORM_FOLDER_KEY Then Return cs.getForm(Val(name))
            If folder.CMFolderKey > TASK_FOLDER_KEY Then Return cs.getTask(Val(name))
            If folder.CMFolderKey > ACTIVITY_FOLDER_KEY Then Return If(u.ValidateNumber(name), cs.getActivity(CLng(name)), cs.getActivityByUID(name))
            Return cs.getEventByUID(name, folder.CMFolderKey, True)
        End Function

        Private Function etag(ByVal key As Object, ByVal lastModified As Object) As String
            ' The tag has the form "key-ticks", so it changes whenever LastModified changes. A key
            ' of 17 with no date gives "17-0".
            Return """" & u.OverrideNull(key) & "-" & If(IsDate(lastModified), CDate(lastModified).Ticks, 0) & """"
        End Function

        Private Function rowTag(ByVal row As DataRowView) As String
            ' The LastModified column is optional. Without it the tag uses 0 ticks and changes
            ' only with the key.
            Return etag(row("CalendarKey"), If(row.DataView.Table.Columns.Contains("LastModified"), row("LastModified"), Nothing))
        End Function

        Private Function itemText(ByVal item As CalendarSyncEvent, ByVal folder As CalendarSyncFolder, ByVal beginTag As Boolean, ByVal endTag As Boolean) As String
            Return cs.getICSTextIncludingChildren(item, s.SystemEmail("system@calendar.example"), beginTag, endTag, folder.CMFolderKey, requestSource)
        End Function

        Private Sub propfind()
            Dim xml As New StringBuilder
            ' Any Depth value other than "0" counts as depth 1, including a missing header and
            ' "infinity".
            Dim depth1 As Boolean = u.OverrideBlank(context.Request.Headers("Depth")) <> "0"
            ' With fewer than two segments the request is for a principal or calendar home. With
            ' no segments the home is the signed-in user's; otherwise it is the named user id's.
            ' The principal is always the signed-in user.
            If parts.Length < 2 Then
                Dim me_ As String = userRow("sptUserGet", "@UserKey", userKey)("UserID")
                Dim home As String = basePath & If(parts.Length = 0, me_, parts(0)) & "/"
                xml.Append(responseXml(home, "<d:resourcetype><d:collection/></d:resourcetype><d:displayname>" & SecurityElement.Escape(me_) & "</d:displayname>" &
                    "<d:current-user-principal><d:href>" & basePath & me_ & "/</d:href></d:current-user-principal>" &
                    "<c:calendar-home-set><d:href>" & home & "</d:href></c:calendar-home-set>"))
                ' Calendars are listed only for a depth-1 request on /caldav/{UserID}/.
                If depth1 And parts.Length = 1 Then
                    Dim calendars As DataTable = If(cs.getAvailableFolders(), New DataTable)
                    For Each row As DataRow In calendars.Rows
                        xml.Append(responseXml(home & row("CMFolderKey") & "/", folderProps(u.OverrideNull(row("FolderName")), cs.getFolder(CLng(row("CMFolderKey")), s).folderColor, u.OverrideNull(row("CanAdd"), 0) = 1, "")))
                    Next
                    ' Widens parts to two segments so that getFolder can be reused for each
                    ' pseudo-calendar. One that getFolder refuses is left out, and
                    ' writeMultistatus later replaces the status it set with 207.
                    ReDim Preserve parts(1)
                    For Each name As String In {"activities", "tasks", "forms"}
                        parts(1) = name
                        Dim folder As CalendarSyncFolder = getFolder()
                        If folder IsNot Nothing Then xml.Append(responseXml(home & name & "/", folderProps(name, folder.folderColor, folder.canEdit, "")))
                    Next
                End If
            Else
                Dim folder As CalendarSyncFolder = getFolder()
                If folder Is Nothing Then Return
                Dim href As String = basePath & parts(0) & "/" & parts(1) & "/"
                If parts.Length > 2 Then
                    Dim item As CalendarSyncEvent = getItem(folder, itemName())
                    If Not item.eventLoaded Then
                        context.Response.StatusCode = StatusCodes.NOT_FOUND
                        Return
                    End If
                    xml.Append(responseXml(href & Uri.EscapeDataString(itemName()) & ".ics", itemProps(etag(item.calendarKey, item.getEventData("LastModified", Nothing)), "")))
                Else
                    Dim rows As DataView = getRows(folder)
                    ' The ctag is a hash of all the item etags joined together. It changes when
                    ' any item is added, removed or modified, which lets clients skip a full
                    ' resync. It is computed even at depth 0.
                    Dim tags As New StringBuilder
                    For Each row As DataRowView In rows
                        tags.Append(rowTag(row))
                        If depth1 Then xml.Append(responseXml(href & Uri.EscapeDataString(itemName(folder, row)) & ".ics", itemProps(rowTag(row), "")))
                    Next
                    ' Inserted at position 0 so that the calendar's own response comes before its
                    ' items.
                    xml.Insert(0, responseXml(href, folderProps(folder.folderName, folder.folderColor, folder.canEdit, u.ComputeHash(tags.ToString))))
                End If
            End If
            writeMultistatus(xml)
        End Sub

        ''' <summary>calendar-multiget answers the items its hrefs name, calendar-query every item of the calendar.</summary>
        Private Sub report()
            Dim folder As CalendarSyncFolder = getFolder()
            If folder Is Nothing Then Return
            Dim body As New XmlDocument
            ' A malformed body throws here and ends up as a 500 through the catch in
            ' processRequest.
            body.Load(context.Request.InputStream)
            Dim names As New List(Of String)
            ' For calendar-multiget, each href becomes its last segment without ".ics", unescaped:
            ' ".../12/a%20b.ics" gives "a b".
            If body.DocumentElement.LocalName = "calendar-multiget" Then
                For Each node As XmlNode In body.GetElementsByTagName("href", "DAV:")
                    names.Add(Uri.UnescapeDataString(Path.GetFileNameWithoutExtension(node.InnerText.TrimEnd("/"c))))
                Next
            Else
                For Each row As DataRowView In getRows(folder)
                    names.Add(itemName(folder, row))
                Next
            End If
            Dim xml As New StringBuilder
            Dim href As String = basePath & parts(0) & "/" & parts(1) & "/"
            For Each name As String In names
                Dim item As CalendarSyncEvent = getItem(folder, name)
                If item.eventLoaded Then
                    xml.Append(responseXml(href & Uri.EscapeDataString(name) & ".ics", itemProps(etag(item.calendarKey, item.getEventData("LastModified", Nothing)), itemText(item, folder, True, True))))
                Else
                    ' A name that matches no item gets its own 404 entry inside the 207 response.
                    xml.Append("<d:response><d:href>" & href & Uri.EscapeDataString(name) & ".ics</d:href><d:status>HTTP/1.1 404 Not Found</d:status></d:response>")
                End If
            Next
            writeMultistatus(xml)
        End Sub

        ''' <summary>A calendar as one VCALENDAR of all its items, or one item with its exceptions.</summary>
        Private Sub getItems()
            Dim folder As CalendarSyncFolder = getFolder()
            If folder Is Nothing Then Return
            Dim text As String = ""
            If parts.Length > 2 Then
                Dim item As CalendarSyncEvent = getItem(folder, itemName())
                If Not item.eventLoaded Then
                    context.Response.StatusCode = StatusCodes.NOT_FOUND
                    Return
                End If
                text = itemText(item, folder, True, True)
            Else
                For Each row As DataRowView In getRows(folder)
                    ' Only the first item writes the VCALENDAR header, and no item writes the
                    ' footer. The footer is appended once below. An empty calendar gets the header
                    ' alone.
                    text &= itemText(getItem(folder, itemName(folder, row)), folder, text.Length = 0, False)
                Next
                If text.Length = 0 Then text = ICS.VCALENDAR_HEADER & vbCrLf
                text &= ICS.VCALENDAR_FOOTER & vbCrLf
            End If
            context.Response.ContentType = "text/calendar; charset=utf-8"
            context.Response.StatusCode = StatusCodes.OK
            context.Response.Write(text)
        End Sub

        ''' <summary>
        ''' Stores a client's event (or to-do) through CalendarSync: an update of the event with its UID in the
        ''' calendar, else a new event, whose excluded dates and exceptions are then saved under it; in the
        ''' activities folder an activity. 201 when new, 204 when changed.
        ''' </summary>
        Private Sub putItem()
            Dim folder As CalendarSyncFolder = getEditableFolder()
            If folder Is Nothing Then Return
            ' Only the first parsed component supplies the UID. Later components are passed on as
            ' exceptions of that event.
            Dim parser As New icsParser(New StreamReader(context.Request.InputStream).ReadToEnd())
            Dim props As icsParserEventProperties = Nothing
            If parser.events.Length > 0 Then props = New icsParserEventProperties(parser.events(0), icsParser.PARSER_COMPONENT.DDAY, timeZoneIndex)
            If props Is Nothing OrElse props.UID.Length = 0 Then
                context.Response.StatusCode = StatusCodes.BAD_REQUEST
                Return
            End If
            Dim activities As Boolean = folder.CMFolderKey > ACTIVITY_FOLDER_KEY
            ' In the activities calendar a numeric path name is an activity key. Otherwise the
            ' lookup uses the UID from the body, not the path name.
            Dim item As CalendarSyncEvent = getItem(folder, If(activities And u.ValidateNumber(itemName()), itemName(), props.UID))
            Dim saved As Boolean
            If item.eventLoaded And activities Then
                saved = cs.updateActivityFromICSParser(parser.events, item)
            ElseIf activities Then
                saved = cs.insertActivityFromICSParser(parser, folder.CMFolderKey - ACTIVITY_FOLDER_KEY, props.UID)
            ElseIf item.eventLoaded Then
                If item.editLevel < CalendarSync.EVENT_EDIT_LEVEL_EDIT Then
                    context.Response.StatusCode = StatusCodes.FORBIDDEN
                    Return
                End If
                saved = cs.updateEventFromICSParser(parser.events, item, s)
            Else
                saved = cs.insertEventFromICSParser(parser, folder.CMFolderKey, props.UID)
                ' The new series is inserted first. Its exceptions and excluded dates are then
                ' saved by an update on the freshly loaded event, since they are stored under it.
                If saved And (parser.events.Length > 1 Or props.exDateList.Length > 0) Then saved = cs.updateEventFromICSParser(parser.events, getItem(folder, props.UID), s)
            End If
            ' Whether the item existed before the PUT decides between 204 and 201. A failed save
            ' gives 500 either way.
            context.Response.StatusCode = If(Not saved, StatusCodes.INTERNAL_SERVER_ERROR, If(item.eventLoaded, StatusCodes.NO_CONTENT, StatusCodes.CREATED))
        End Sub

        ' The calendar of the item a PUT or DELETE names, where the user may change it; else Nothing, the status set.
        Private Function getEditableFolder() As CalendarSyncFolder
            Dim folder As CalendarSyncFolder = getFolder()
            If folder Is Nothing Then Return Nothing
            ' PUT and DELETE are accepted only on item paths of three segments. Other depths get
            ' 405; a calendar without edit rights gets 403.
            If parts.Length <> 3 Or Not folder.canEdit Then
                context.Response.StatusCode = If(parts.Length <> 3, StatusCodes.METHOD_NOT_ALLOWED, StatusCodes.FORBIDDEN)
                Return Nothing
            End If
            Return folder
        End Function

        Private Sub deleteItem()
            Dim folder As CalendarSyncFolder = getEditableFolder()
            If folder Is Nothing Then Return
            Dim item As CalendarSyncEvent = getItem(folder, itemName())
            If Not item.eventLoaded Then
                context.Response.StatusCode = StatusCodes.NOT_FOUND
            ElseIf If(folder.CMFolderKey > ACTIVITY_FOLDER_KEY, cs.deleteActivity(item), cs.deleteEvent(item, True)) Then
                context.Response.StatusCode = StatusCodes.NO_CONTENT
            Else
                context.Response.StatusCode = StatusCodes.INTERNAL_SERVER_ERROR
            End If
        End Sub

        ''' <summary>The item's name in the path, without ".ics".</summary>
        Private Function itemName() As String
            ' Removes only a trailing extension, ignoring case: "abc.ICS" gives "abc".
            Return Regex.Replace(parts(2), "\.ics$", "", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' Parameters are cleared first because the shared DAL keeps them between calls.
        ''' </summary>
        Private Function userRow(ByVal procedure As String, ByVal parameter As String, ByVal value As Object) As DataRow
            d.RemoveParameters()
            d.AddParameter(parameter, value)
            Return d.ExecuteDataRow(procedure)
        End Function

        ''' <summary>
        ''' The name and color are escaped, while the ctag goes in as it is. Read privilege is
        ''' always granted, and write only when canEdit is set.
        ''' </summary>
        Private Function folderProps(ByVal name As String, ByVal color As String, ByVal canEdit As Boolean, ByVal ctag As String) As String
            Return "<d:resourcetype><d:collection/><c:calendar/></d:resourcetype><d:displayname>" & SecurityElement.Escape(name) & "</d:displayname>" &
                "<a:calendar-color>" & SecurityElement.Escape(color) & "</a:calendar-color>" &
                "<c:supported-calendar-component-set><c:comp name=""VEVENT""/><c:comp name=""VTODO""/></c:supported-calendar-component-set>" &
                "<d:current-user-privilege-set><d:privilege><d:read/></d:privilege>" & If(canEdit, "<d:privilege><d:write/></d:privilege>", "") & "</d:current-user-privilege-set>" &
                If(ctag.Length > 0, "<cs:getctag>" & ctag & "</cs:getctag>", "")
        End Function

        Private Function itemProps(ByVal tag As String, ByVal calendarData As String) As String
            ' The ICS text is escaped so that it nests as XML text inside calendar-data.
            Return "<d:getetag>" & SecurityElement.Escape(tag) & "</d:getetag><d:getcontenttype>text/calendar; charset=utf-8</d:getcontenttype>" &
                If(calendarData.Length > 0, "<c:calendar-data>" & SecurityElement.Escape(calendarData) & "</c:calendar-data>", "")
        End Function

        ''' <summary>
        ''' The href is escaped, but props is inserted as XML that has already been built.
        ''' </summary>
        Private Function responseXml(ByVal href As String, ByVal props As String) As String
            Return "<d:response><d:href>" & SecurityElement.Escape(href) & "</d:href><d:propstat><d:prop>" & props & "</d:prop><d:status>HTTP/1.1 200 OK</d:status></d:propstat></d:response>"
        End Function

        Private Sub writeMultistatus(ByVal xml As StringBuilder)
            ' The prefixes d, c, cs and a declared here are the ones used by responseXml,
            ' folderProps and itemProps.
            context.Response.StatusCode = StatusCodes.MULTISTATUS
            context.Response.ContentType = "application/xml; charset=utf-8"
            context.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?><d:multistatus xmlns:d=""DAV:"" xmlns:c=""urn:ietf:params:xml:ns:caldav"" " &
                "xmlns:cs=""http://calendarserver.org/ns/"" xmlns:a=""http://apple.com/ns/ical/"">" & xml.ToString & "</d:multistatus>")
        End Sub
    End Class
End Namespace

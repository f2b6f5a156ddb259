Imports GALTEVIO.Framework.RemoteObjectRequest
Imports com.TheSilentGroup.Fluorine
Imports System.Web

Public Class RemoteObjectHandler
    ''' <summary>
    ''' Object sent back to the client. initRequest rebuilds it on every call with the echoed tranID
    ''' and a data slot, and the helper methods later add errors, warnings, timings, identity and
    ''' flags to it.
    ''' </summary>
    Public response As ASObject
    Public companyKey As Long
    Public userKey As Long
    ''' <summary>
    ''' Payload that initRequest stores under response("data"). initRequest swaps in a fresh
    ''' instance each time, so a reference taken before initRequest points at an object the response
    ''' no longer holds.
    ''' </summary>
    Public data As New ASObject
    ''' <summary>
    ''' The request's "parameters" entry. Client-login validation and loaded() read individual
    ''' values from it by name.
    ''' </summary>
    Public parms As ASObject
    ''' <summary>
    ''' When True, initRequest returns right after wiring response and parms. That skips
    ''' registration, ticket decoding, logging and client-login checks, so the keys given to the
    ''' two-argument constructor stay as they are.
    ''' </summary>
    Public isSynchronous As Boolean = False
    Protected parmProp As ASObject
    Protected d As New DAL
    Protected f As New Functions
    Protected dt As DataTable
    Protected u As New Utilities
    Private logID As String = ""
    ''' <summary>
    ''' Nonzero only after initRequest has written a log row for this request. setEndTime uses it to
    ''' mark that row complete.
    ''' </summary>
    Private logKey As Long = 0
    Private methodName As String = ""
    Private logUserKey As Long = 0
    ''' <summary>
    ''' Set when the object is built, then reset in initRequest once the ticket has been decoded (or
    ''' at the end of the no-ticket path). serverDuration is therefore measured from that point, not
    ''' from construction.
    ''' </summary>
    Private startTime As DateTime = Now
    Private endTime As DateTime
    ''' <summary>
    ''' Stays 0 unless client-login validation finds that the acting user's CompanyKey differs from
    ''' the companyKey in the ticket.
    ''' </summary>
    Protected clientCompanyKey As Long = 0
    ''' <summary>
    ''' The user named by the ticket. It is kept apart from userKey because client-login validation
    ''' may replace userKey with parms("asUserKey").
    ''' </summary>
    Protected loggedUserKey As Long
    ''' <summary>
    ''' Copied from the user row's ClientVendorLogin column. isClientVendorLogin is True only when
    ''' the value is exactly 1.
    ''' </summary>
    Protected isClientLogin As Short = 0
    Protected ReadOnly Property isClientVendorLogin As Boolean
        Get
            Return (isClientLogin = 1)
        End Get
    End Property
    ''' <summary>
    ''' Filled by ValidateRegistration when it fails; initRequest appends it to the response errors.
    ''' </summary>
    Public msRegistrationError As String = ""
    ''' <summary>
    ''' Filled by ValidateRequestToken on rejection; initRequest sends it as ErrorString.
    ''' </summary>
    Private msRequestTokenError As String = ""

    ''' <summary>
    ''' Leaves isSynchronous False, so initRequest authenticates from the request's authentication
    ''' ticket.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Server-side entry point: the caller supplies the keys directly and initRequest skips every
    ''' authentication step.
    ''' </summary>
    Public Sub New(ByVal companyKey As Long, ByVal userKey As Long)
        Me.companyKey = companyKey
        Me.userKey = userKey
        isSynchronous = True
    End Sub
    ''' <summary>
    ''' Returns False after recording a reason in the response when authentication fails, so callers
    ''' must check the result before trusting userKey or companyKey. validateTicket False skips
    ''' decoding entirely and leaves the keys unchanged. validateClientLogin enables the acting-user
    ''' checks against the user row.
    ''' </summary>
    Public Overridable Function initRequest(ByVal request As ASObject, Optional validateTicket As Boolean = True, Optional validateClientLogin As Boolean = False) As Boolean

        response = New ASObject()
        ' Echoing tranID lets the client match this response to its request.
        response("tranID") = request("tranID")

        data = New ASObject()
        response("data") = data

        parms = request("parameters")
        parmProp = request("parameterProperties")
        Dim t1 As DateTime = Now

        ' The synchronous path returns before any timing is recorded, so initTime is absent from
        ' its response.
        If isSynchronous Then
            Return True
        End If

        Dim authentication As String = CStr(request("authentication"))

        If validateTicket = True Then

            ' Registration is checked before the ticket is even decrypted, so an unregistered
            ' install rejects every request regardless of its credentials.
            If Not ValidateRegistration() Then
                Me.appendError(msRegistrationError)
                Return False
            End If

            ' The decrypted ticket is pipe separated, with userKey first and companyKey second.
            ' For example "42|7" yields userKey 42 and companyKey 7. A value with no pipe splits
            ' into one element and is rejected.
            Dim ok As String = u.Decrypt(authentication, True)
            Dim aryInfo() As String = Split(ok, "|")

            If aryInfo.Length = 1 Then
                appendError("Invalid Authentication")
                Return False
            End If

            startTime = Now

            ' Both parts must pass ValidateNumber before they are assigned; otherwise the request
            ' fails with Invalid Authentication.
            If u.ValidateNumber(aryInfo(0)) And u.ValidateNumber(aryInfo(1)) Then

                userKey = aryInfo(0)
                companyKey = aryInfo(1)

                ' The request token is checked only for the apps "platinum" and "internal", and
                ' only when the EnableRequestToken setting is on. A rejection is reported through
                ' ErrorString and ErrorCode -99 rather than the errors list.
                If (u.OverrideBlank(request("app")) = "platinum" Or u.OverrideBlank(request("app")) = "internal") _
                        And u.OverrideBlank(u.GetAppSetting("EnableRequestToken"), False) Then
                    If Not ValidateRequestToken(request("requestToken"), u.OverrideBlank(request("app"))) Then
                        response.Add("ErrorString", msRequestTokenError)
                        response.Add("ErrorCode", -99)
                        Return False
                    End If
                End If

                ' Database logging applies to one configured user only. With LogUserKey set to 15,
                ' user 15 is logged; for user 16 logUserKey is reset to 0 and nothing is written.
                logUserKey = u.OverrideBlank(u.GetAppSetting("LogUserKey"), CLng(0))
                If Not logUserKey = userKey Then logUserKey = 0
                If logUserKey > 0 Then

                    methodName = u.OverrideBlank(request("methodName"))

                    ' The logged text joins the procedure name from the parameters and any raw sql
                    ' from the request, each preceded by a line break.
                    Dim sSQL As String = ""
                    If parms.ContainsKey("procedureName") Then
                        sSQL += vbCrLf & parms("procedureName")
                    End If
                    If request.ContainsKey("sql") Then
                        sSQL += vbCrLf & request("sql")
                    End If
                    If sSQL IsNot Nothing Then
                        ' A failure to write the log is written to debug output only, so the
                        ' request still proceeds. logKey keeps its earlier value when the insert
                        ' throws before ReturnValue is read.
                        Try
                            d.RemoveParameters()
                            d.AddParameter("@UserKey", logUserKey)
                            d.AddParameter("@Method", methodName)
                            d.AddParameter("@Parameters", u.OverrideBlank(sSQL))
                            d.ExecNonQuery("sptDBLogInsert")
                            logKey = d.ReturnValue
                            d.RemoveParameters()
                        Catch ex As Exception
                            Debug.WriteLine(ex.Message)
                        End Try
                    Else
                        logKey = 0
                    End If
                End If
                loggedUserKey = userKey
                ' A client-portal caller may act as another user through asUserKey. The checks
                ' below limit which user that can be.
                If (validateClientLogin) Then
                    'if client portal user, we reset userKey to ClientuserKey that we want to pass in
                    If u.OverrideBlank(parms("asUserKey"), CLng(0)) > 0 Then
                        userKey = parms("asUserKey")
                    End If

                    Dim userRow As DataRow = f.GetUserRow(userKey)
                    If userRow IsNot Nothing Then
                        ' If the acting user belongs to an owner company, that owner must equal
                        ' the ticket's companyKey. Otherwise the acting user must be the ticket's
                        ' own user. So asUserKey can only name a client-owned user of the same
                        ' company.
                        If u.OverrideNull(userRow("OwnerCompanyKey"), CLng(0)) > 0 Then
                            If Not u.OverrideNull(userRow("OwnerCompanyKey"), CLng(0)) = companyKey Then
                                appendError("Invalid Authentication")
                                Return False
                            End If
                            'spt_ValidateSecurityGroupContactAccess first parameter if is null could cause error.   Such as if clientOwned companyKey changed via Company Switch mode and then clientOwned contact is selected
                            If u.OverrideNull(userRow("SecurityGroupKey"), CLng(0)) = 0 Then
                                d.RemoveParameters()
                                d.AddParameter("@UserKey", userKey)
                                'Set to Default ContactSecurityGroupKey.!!!
                                d.ExecNonQuery("sptUserDefaultContactSecurityGroup")
                                If d.ReturnValue = -1 Then
                                    appendError("No default contact security group has been set")
                                    Return False
                                End If
                            End If
                        ElseIf Not userKey = loggedUserKey Then
                            appendError("Invalid Authentication")
                            Return False
                        End If
                        ' Records the acting user's own company when it differs from the ticket
                        ' company, for example a client user whose CompanyKey is not the owner's
                        ' key.
                        If Not companyKey = u.OverrideNull(userRow("CompanyKey"), CLng(0)) Then
                            clientCompanyKey = u.OverrideNull(userRow("CompanyKey"), CLng(0))
                        End If
                        isClientLogin = u.OverrideNull(userRow("ClientVendorLogin"), CLng(0))
                    End If
                End If
                Dim t2 As DateTime = Now
                ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds. For
                ' example, 2,500,000 ticks is 0.25.
                response("initTime") = (t2.Ticks - t1.Ticks) / 10000000
                Return True
            Else
                Me.appendError("Invalid Authentication")
                Return False

            End If
        Else
            ' Ticket validation is skipped here: userKey and companyKey keep their prior values,
            ' which are 0 after the parameterless constructor.
            Dim t2 As DateTime = Now
            response("initTime") = (t2.Ticks - t1.Ticks) / 10000000
            startTime = Now
            Return True
        End If

    End Function

    ''' <summary>
    ''' Stamps serverDuration in seconds since startTime and, when a log row exists, marks it
    ''' complete. Errors from that update are written to debug output only.
    ''' </summary>
    Protected Sub setEndTime()

        endTime = Now
        response("serverDuration") = (endTime.Ticks - startTime.Ticks) / 10000000

        If logKey > 0 Then
            Try
                d.RemoveParameters()
                d.AddParameter("@DBLogKey", logKey)
                d.ExecNonQuery("sptDBLogUpdateComplete")
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Flags the response as denied and finishes it through setResponse, so timing and the log
    ''' completion still happen.
    ''' </summary>
    Protected Function setResponseAccessDenied() As ASObject

        appendAccessDenied()
        Return setResponse()

    End Function

    Public Sub appendAccessDenied()
        response("accessDenied") = True
    End Sub


    ''' <summary>
    ''' Reads the flag that appendAccessDenied sets; it is False when the key is absent.
    ''' </summary>
    Public ReadOnly Property accessDenied() As Boolean
        Get
            If response.ContainsKey("accessDenied") Then
                Return u.OverrideBlank(response("accessDenied"), False)
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Creates response when it is missing, so this overload works even before initRequest;
    ''' ValidateRegistration relies on that. Each call appends one entry with message, entity,
    ''' rowIndex and errorType to response("errors").
    ''' </summary>
    Public Sub appendError(ByVal message As String, Optional ByVal entity As String = "row", Optional ByVal rowindexOrKey As String = "", Optional ByVal errorType As String = "")

        If response Is Nothing Then response = New ASObject
        If Not response.ContainsKey("errors") Then response("errors") = New ArrayList
        Dim err As New ASObject
        Dim errors As ArrayList = response("errors")

        err.Add("message", message)
        err.Add("entity", entity)
        err.Add("rowIndex", rowindexOrKey)
        err.Add("errorType", errorType)

        errors.Add(err)

    End Sub
    ''' <summary>
    ''' Unlike the other overload, this writes into the given object's own "errors" map keyed by
    ''' field, so a second message for the same field replaces the first.
    ''' </summary>
    Public Sub appendError(ByVal message As String, ByVal data As ASObject, Optional ByVal field As String = "row")
        If Not data.ContainsKey("errors") Then data("errors") = New ASObject
        data("errors")(field) = message
    End Sub

    ''' <summary>
    ''' Removes only the keys stored on data. The list kept in response("errors") by the first
    ''' appendError overload is not touched.
    ''' </summary>
    Protected Sub clearAllErrors()
        data.Remove("errors")
        data.Remove("accessDenied")
    End Sub
    ''' <summary>
    ''' Unlike appendError, this does not create response, so it needs initRequest or an earlier
    ''' appendError to have built it first.
    ''' </summary>
    Public Sub appendWarning(ByVal message As String, Optional ByVal entity As String = "", Optional ByVal rowindexOrKey As Long = 0, Optional ByVal errorType As String = "")

        If Not response.ContainsKey("warnings") Then response("warnings") = New ArrayList
        Dim war As New ASObject
        Dim warnings As ArrayList = response("warnings")

        war.Add("message", message)
        war.Add("entity", entity)
        war.Add("rowIndex", rowindexOrKey)
        war.Add("errorType", errorType)

        warnings.Add(war)

    End Sub
    ''' <summary>
    ''' Adds the error when the value is Nothing, DBNull or an empty string. A string of spaces
    ''' counts as present.
    ''' </summary>
    Public Sub appendRequired(ByVal value As Object, ByVal message As String, Optional ByVal entity As String = "row", Optional ByVal rowindexOrKey As String = "", Optional ByVal errorType As String = "")
        If value Is Nothing Then
            appendError(message, entity, rowindexOrKey, errorType)
        ElseIf IsDBNull(value) Then
            appendError(message, entity, rowindexOrKey, errorType)
        ElseIf Len(CStr(value)) = 0 Then
            appendError(message, entity, rowindexOrKey, errorType)
        End If
    End Sub
    ''' <summary>
    ''' When restrictFields is given, the table's columns are filtered before the table is stored in
    ''' data under tableName.
    ''' </summary>
    Public Sub addTable(ByVal tbl As DataTable, Optional ByVal tableName As String = "table", Optional ByVal restrictFields As String = "")

        If restrictFields.Length > 0 Then
            filterTableColumns(tbl, restrictFields)
        End If

        data.Add(tableName, tbl)

    End Sub


    Public Sub filterTableColumns(ByRef table As DataTable, ByVal fields As String)
        u.filterTableColumns(table, fields)
    End Sub

    Public Sub removeTableColumns(ByRef table As DataTable, ByVal fields As String)
        u.removeTableColumns(table, fields)
    End Sub

    ''' <summary>
    ''' Looks only at response("errors"). Field messages stored by the data-level appendError
    ''' overload are not counted.
    ''' </summary>
    Public ReadOnly Property errorsExist() As Boolean
        Get
            If response.ContainsKey("errors") Then
                Dim errors As ArrayList = response("errors")
                If Not IsNothing(errors) Then
                    If errors.Count > 0 Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Matches the entity value each error was recorded with; appendError uses "row" when no entity
    ''' is given.
    ''' </summary>
    Public Function errorsExistForEntity(ByVal entity As String) As Boolean
        If response.ContainsKey("errors") Then
            Dim errors As ArrayList = response("errors")

            If Not IsNothing(errors) Then
                Dim errs As Array = errors.ToArray
                Dim obj As ASObject
                Dim i As Long
                For i = 0 To errs.Length - 1
                    obj = errs(i)
                    If obj("entity") = entity Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns an empty array when there is no errors list or nothing matches.
    ''' </summary>
    Public Function getErrorsForEntity(ByVal entity As String) As Array
        Dim errorsForEntity As New ArrayList
        If response.ContainsKey("errors") Then
            Dim errors As ArrayList = response("errors")

            If Not IsNothing(errors) Then
                Dim errs As Array = errors.ToArray
                Dim obj As ASObject
                Dim i As Long
                For i = 0 To errs.Length - 1
                    obj = errs(i)
                    If obj("entity") = entity Then
                        errorsForEntity.Add(obj)
                    End If
                Next
            End If
        End If
        Return errorsForEntity.ToArray

    End Function

    ''' <summary>
    ''' The result is cached in Application state: once AppRegistrationKey is non-empty, every later
    ''' request passes immediately until a failed check clears it. The decrypted RegistrationKey
    ''' setting holds pipe-separated fields: machine name, maximum users, maximum companies,
    ''' multi-tenant flag and stop date. Any exception is logged and returns False without touching
    ''' the cache.
    ''' </summary>
    Public Function ValidateRegistration() As Boolean

        Try

            Dim oContext As HttpContext = HttpContext.Current
            If Len(oContext.Application("AppRegistrationKey")) > 0 Then
                Return True
            Else
                ' MultiTenant
                ' If this is development, quit checking
                If u.GetAppSetting("InstallLocation") = "Development" Then
                    ' Development installs mark themselves registered with no user limit and skip
                    ' all key checks.
                    oContext.Application.Lock()
                    oContext.Application("AppRegistrationKey") = "REGISTERED"
                    oContext.Application("MaxUserCount") = -1  ' No limit
                    oContext.Application.UnLock()
                    Return True
                End If

                Dim Crypto As New Encryptor()
                ' The setting is decrypted with a fixed pass phrase. An empty result is treated as
                ' an invalid code.
                Dim sKey As String = Crypto.Decrypt(u.GetAppSetting("RegistrationKey"), "YOUR_REGISTRATION_CODE", True)
                Dim lCount As Short = -1 ' No count for web

                If sKey.Length = 0 Then
                    ' Invalid Registration Code
                    msRegistrationError = "Invalid Registration Code"
                    Return False
                End If
                ' Decrypted key has to be pipe delimited...
                ' MachineID|MaxUserCount
                Dim iPipe As Short = InStr(sKey, "|")
                If iPipe = 0 Then
                    ' Invalid Registration Code
                    msRegistrationError = "Invalid Registration Code"
                    Return False
                End If
                Dim bValid As Boolean = True
                ' Check to see if a new he should be generated
                Dim vKeys() As String = sKey.Split("|")
                Dim bMultiTenant As Boolean
                ' The multi-tenant flag is read only when the key has at least four fields;
                ' otherwise it stays False.
                If vKeys.Length >= 4 Then
                    If CInt(vKeys(3)) = 1 Then
                        bMultiTenant = True
                    Else
                        bMultiTenant = False
                    End If
                End If


                Dim sStopDate As String
                Dim sNewDate As Date
                ' A stop date is read only from a five-field key. With no date, multi-tenant
                ' installs get yesterday, which forces the admin check and fails unless that check
                ' extends the date; single-tenant installs get ten years ahead.
                If vKeys.Length = 5 Then
                    sStopDate = vKeys(4)
                    If sStopDate.Length = 0 Then
                        If bMultiTenant = True Then
                            sNewDate = Now.AddDays(-1) ' For MultiTenant if no date, set it so the program will work
                        Else
                            sNewDate = Now.AddYears(10)
                        End If
                    ElseIf Not IsDate(sStopDate) Then
                        ' Invalid Stop Date err = 0
                        msRegistrationError = "Invalid Stop Date"
                        Return False
                    Else
                        sNewDate = CDate(sStopDate)
                    End If
                Else
                    If bMultiTenant Then
                        sNewDate = Now.AddDays(-1) ' For MultiTenant if no date, set it so the program will work
                    Else
                        sNewDate = Now.AddYears(10)
                    End If
                End If

                'Need to check the Admin Server once every 5 days
                If bMultiTenant Then

                    'If NOW is greater than Stop date then it will connect with cloud
                    If Now >= sNewDate.AddDays(-5) Then

                        Try

                            Dim XML, XMLRequest As Chilkat.Xml
                            XML = New Chilkat.Xml
                            XMLRequest = New Chilkat.Xml

                            ' The request is a Request element with Action ValidateSubscription
                            ' and a SiteID child holding the InstallLocation setting.
                            XMLRequest.LoadXml("<Request></Request>")
                            XMLRequest.AddAttribute("Action", "ValidateSubscription")

                            If IsNothing(XMLRequest) Then
                                u.logDebug("1 Request is Nothing")
                            End If
                            If IsNothing(u.GetAppSetting("InstallLocation")) Then
                                u.logDebug("2 Location is Nothing")
                            End If
                            XMLRequest.NewChild2("SiteID", u.GetAppSetting("InstallLocation"))

                            Try

                                XML.LoadXml(HTTPService.Send("http://admin.evrebex.example/services.aspx", "xml=" & XMLRequest.GetXml(), HTTPService.HTTPMethod.HTTP_POST))

                                If IsNothing(XML) Then

                                    u.logError("3 Not able to make Request " & vbCrLf & XMLRequest.LastErrorText)
                                    msRegistrationError = "Unable to connect to the Evrebex Admin server."

                                    bValid = False
                                Else


                                    ' Any child element in the reply is treated as a refusal, and
                                    ' the reply's XML becomes the error text. An empty reply
                                    ' accepts the subscription.
                                    If XML.NumChildren > 0 Then

                                        u.logError(XML.GetXml)
                                        msRegistrationError = XML.GetXml
                                        bValid = False

                                    Else

                                        ' The stop date moves to 30 days after the later of the
                                        ' old stop date and now. A date already past becomes now
                                        ' plus 30; a date three days ahead ends up 33 days ahead.
                                        If sNewDate < Now Then sNewDate = Now()
                                        sNewDate = sNewDate.AddDays(30)

                                        'Save to the web.config file.
                                        sKey = ""
                                        For i As Integer = 0 To 2
                                            If sKey.Length > 0 Then sKey += "|"
                                            sKey += vKeys(i)
                                        Next
                                        If bMultiTenant Then
                                            sKey = u.EndsWith(sKey, "|") & "1"
                                        Else
                                            sKey = u.EndsWith(sKey, "|") & "0"
                                        End If

                                        sKey = u.EndsWith(sKey, "|") & sNewDate.ToShortDateString()

                                        Try

                                            Dim configfile As String = u.EndsWith(u.MapPath(""), "\") & "web.config"

                                            If u.FileExists(configfile) Then
                                                Dim config As New Xml.XmlDocument
                                                Dim item, appSettings As Xml.XmlNode, items As Xml.XmlNodeList
                                                Dim key As String
                                                config.Load(configfile)

                                                'Get the appsettings node
                                                appSettings = config.GetElementsByTagName("appSettings").Item(0)
                                                items = appSettings.ChildNodes
                                                For i As Integer = 0 To items.Count
                                                    item = items.Item(i)
                                                    If Not IsNothing(item) Then
                                                        If item.Name = "add" Then

                                                            key = u.XMLGetAttrValue(item, "key")

                                                            If key = "RegistrationKey" Then

                                                                'Remove the value attribute.
                                                                item.Attributes.RemoveNamedItem("value")
                                                                u.XMLSetAttrValue(config, item, "value", Crypto.Encrypt(sKey, "YOUR_REGISTRATION_CODE", True))
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                'Save the file.
                                                config.Save(configfile)
                                            End If

                                        Catch ex As Exception
                                        End Try

                                        ' No count for web
                                        lCount = -1

                                    End If

                                End If

                            Catch ex As Exception
                                ' If the service cannot be reached but the key carries a stop
                                ' date, the failure is forgiven, and the stop-date check below
                                ' decides instead.
                                u.logError("Request Error:" & ex.Message)
                                msRegistrationError = "Unable to connect to the Evrebex Admin server."

                                bValid = False

                                'Only if there is a processign date then we will check the database registration code for the date
                                If vKeys.Length = 5 Then
                                    If vKeys(4).Length > 0 Then

                                        lCount = -1 'set to unlimited user for now.   Stop date will handle it 

                                        bValid = True
                                    End If
                                End If
                            End Try

                        Catch ex As Exception
                            msRegistrationError = "Unable to connect to the Evrebex Admin server."
                            u.logError(ex.Message & ex.StackTrace)
                            bValid = False
                        End Try

                    End If

                End If

                ' Check to see if it's after the stop date
                If Now > sNewDate Then
                    ' Not going to allow it anymore
                    Dim oTempContext As HttpContext = HttpContext.Current
                    oTempContext.Application.Lock()
                    oTempContext.Application("AppRegistrationKey") = ""
                    oTempContext.Application("MaxUserCount") = 0
                    oTempContext.Application.UnLock()

                    msRegistrationError = "You have exceeded the stop working date of: " & sNewDate.ToShortDateString
                    Return False
                End If

                ' The first key field must match the server's machine name, compared without
                ' regard to case.
                If oContext.Server.MachineName.ToUpper = vKeys(0).ToUpper Then



                    ' Need to check the MaxCompanyCount too
                    Dim sCompanyCount As Short
                    ' A two-field key allows one company. The count covers unlocked companies that
                    ' have no owner company, so a limit of 3 fails once 4 such companies exist. A
                    ' limit of 0 or less skips the check.
                    If vKeys.Length = 2 Then
                        sCompanyCount = 1
                    Else
                        sCompanyCount = vKeys(2)
                    End If
                    If sCompanyCount > 0 Then
                        d.RemoveParameters()
                        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "Select Count(*) as CompCount from tCompany (nolock) Where OwnerCompanyKey IS NULL and ISNULL(Locked, 0) = 0")
                        If u.OverrideNull(dr("CompCount"), CLng(0)) > sCompanyCount Then
                            msRegistrationError = "You have exceeded your maximum company count of: " & sCompanyCount
                            bValid = False
                        End If
                    End If

                    ' A user limit of -1 disables this check. Only active users of unlocked
                    ' companies who are not client or vendor logins are counted, and a count
                    ' within the limit is stored as MaxUserCount.
                    If CType(vKeys(1), Integer) > -1 Then
                        ' Important - make sure we exclude client or vendor logins from the user count          
                        d.RemoveParameters()
                        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "Select Count(*) as CompCount from tUser u (nolock) inner join tCompany c (nolock) on ISNULL(u.OwnerCompanyKey, u.CompanyKey) = c.CompanyKey Where u.UserID is not null and u.Active = 1 and ISNULL(c.Locked, 0) = 0 and ISNULL(u.ClientVendorLogin, 0) = 0")

                        If u.OverrideNull(dr("CompCount"), CLng(0)) > u.OverrideBlank(vKeys(1), CLng(0)) Then
                            msRegistrationError = "You have exceeded your maximum user count of: " & u.OverrideBlank(vKeys(1), CLng(0))
                            bValid = False
                        Else
                            ' Set it so the rptSystemOptions report can access the registered count
                            lCount = u.OverrideBlank(vKeys(1), CLng(0))
                        End If
                    End If
                Else
                    ' mismatch machine ID
                    msRegistrationError = "The Machine ID does not match the registration key."
                    bValid = False
                End If

                'Second group of passwords.
                Dim sUserLevels As String = Crypto.Decrypt(u.GetAppSetting("UserLevels"), "YOUR_REGISTRATION_CODE", True)
                If sUserLevels.Length > 0 Then
                    Dim vLevels() As String = sUserLevels.Split("|")
                    For Each sLevels As String In vLevels
                        Dim vL() As String = sLevels.Split(":")
                        Dim sLevel As Short = u.OverrideBlank(vL(0), CLng(0))
                        Dim sCount As Long = u.OverrideBlank(vL(1), CLng(0))
                        d.RemoveParameters()
                        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "Select Count(*) as CompCount from tUser Where UserID is not null and Active = 1 and ISNULL(ClientVendorLogin, 0) = 0 and RightLevel = " & sLevel)
                        If sCount < u.OverrideNull(dr("CompCount"), CLng(0)) Then
                            msRegistrationError = "You have exceeded the maximum users at Level " & sLevel & " (" & u.OverrideNull(dr("CompCount"), CLng(0)) & " of: " & sCount & ")"
                            bValid = False
                        End If
                    Next
                End If

                ' If valid
                If bValid Then
                    oContext.Application.Lock()
                    oContext.Application("AppRegistrationKey") = "REGISTERED"
                    oContext.Application("MaxUserCount") = lCount
                    oContext.Application.UnLock()
                    Return True
                Else
                    oContext.Application.Lock()
                    oContext.Application("AppRegistrationKey") = ""
                    oContext.Application("MaxUserCount") = 0
                    oContext.Application.UnLock()

                    If msRegistrationError.Length > 0 Then
                        appendError(msRegistrationError)
                    End If

                    Return False
                End If
            End If

        Catch ex As Exception
            u.logError(ex.Message & ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For a known user, the token is accepted if the internal app's token decrypts to a fixed
    ''' value, or if it equals the user's token in the Application cache keyed by userKey. On a
    ''' cache miss, the token stored on the user row is compared and then cached. With userKey 0,
    ''' only tokens whose decryption contains "|GuestLogin" pass. Exceptions are logged and reject
    ''' the token.
    ''' </summary>
    Public Function ValidateRequestToken(ByVal reqToken As String, ByVal app As String) As Boolean
        Try
            If userKey > 0 Then
                If reqToken.Length > 0 Then
                    If app = "internal" Then
                        If u.Decrypt(reqToken, True) = "YOUR_INTERNAL_REQUEST_TOKEN" Then
                            Return True
                        End If
                    End If


                    If HttpContext.Current.Application("RequestTokens") IsNot Nothing Then
                        If HttpContext.Current.Application("RequestTokens")(userKey.ToString()) = reqToken Then
                            Return True
                        End If
                    End If

                    ' If it's not available in the cache yet, then check the database to see if that's the current token that's stored with the user.
                    ' If it is, add it to the cache.
                    Dim userRow As DataRow = f.GetUserRow(userKey)

                    If u.OverrideBlank(userRow("RequestToken")) = reqToken Then
                        HttpContext.Current.Application.Lock()
                        ' The shared token map is created on first use inside the Application
                        ' lock, so concurrent requests do not both create it.
                        If HttpContext.Current.Application("RequestTokens") Is Nothing Then
                            HttpContext.Current.Application("RequestTokens") = New ASObject
                            HttpContext.Current.Application("RequestTokens").Add(userKey.ToString(), reqToken)
                        Else
                            HttpContext.Current.Application("RequestTokens")(userKey.ToString()) = reqToken
                        End If
                        HttpContext.Current.Application.UnLock()
                        Return True
                    End If


                End If

            Else

                Dim decryptToken As String = u.Decrypt(reqToken, True)

                If decryptToken.Contains("|GuestLogin") Then
                    Return True
                End If
            End If

            msRequestTokenError = "Authorization failed.  Please logout and sign back in before retrying your request."
            Return False

        Catch ex As Exception

            u.logError(ex.Message & ex.StackTrace)
            Return False

        End Try
    End Function

    Protected Sub addIdentity(ByVal identity As Long)

        response("identity") = identity

    End Sub

    Protected Function addIdentity(Optional ByVal paramName As String = "@oIdentity") As Long

        Dim ident As Long = d.GetIdentity(paramName)
        addIdentity(ident)
        Return ident

    End Function

    ''' <summary>
    ''' Checks hasLab on a new Functions object first. If that returns False, it falls back to the
    ''' user's session value named LAB_ plus the id, such as LAB_42.
    ''' </summary>
    Protected Function hasLab(ByVal labID As String) As Boolean
        Dim f As New Functions()
        If f.hasLab(companyKey, userKey, labID) Then
            Return True
        Else
            Dim sess As New DBSession
            sess.Load("user", userKey)
            Return u.OverrideBlank(u.DBBool(sess.Session("LAB_" & labID)), False)
        End If
    End Function

    ''' <summary>
    ''' Final step of a request: stamps the client-login flag and the timing, and completes the log
    ''' row. An override that skips it loses serverDuration and leaves the log row open.
    ''' </summary>
    Protected Overridable Function setResponse() As ASObject
        response("isClientVendorLogin") = isClientVendorLogin
        setEndTime()
        Return response
    End Function

    ' --------------------------- SECURITY STUFF ----------------------------
    Protected Overridable ReadOnly Property actionRightID As String
        Get
            Return ""
        End Get
    End Property

    Private _permissions As Rights
    Protected Property permissions() As Rights
        Get
            ' Created on first read for the current userKey and companyKey. Reading it before
            ' initRequest has settled userKey would bind it to the wrong user.
            If _permissions Is Nothing Then
                _permissions = New Rights(userKey, companyKey, True)
            End If
            Return _permissions
        End Get
        Set(ByVal value As Rights)
            _permissions = value
        End Set
    End Property
    Protected ReadOnly Property timeZoneIndex() As Long
        Get
            Return permissions.TimeZoneIndex
        End Get
    End Property
    Protected ReadOnly Property culture() As Integer
        Get
            Return permissions.Culture
        End Get
    End Property
    Protected ReadOnly Property userName() As String
        Get
            ' Returns an empty name when the permissions object has no user row.
            If permissions.user Is Nothing Then
                Return ""
            End If
            Return permissions.user("UserName")
        End Get
    End Property
    Protected ReadOnly Property userEmail() As String
        Get
            Return permissions.Email
        End Get
    End Property
    Protected Function loadRights(Optional ByVal rightIDs As String = "", Optional ByVal setGroup As String = "") As ASObject
        permissions.loadRights(rightIDs, setGroup)
    End Function
    Protected Function getRight(ByVal rightID) As Boolean
        Return permissions.getRight(rightID)
    End Function


    ''' <summary>
    ''' anyRight True passes when any listed right is held; False requires every one, as passed on
    ''' to permissions.
    ''' </summary>
    Protected Function hasRight(ByVal rightsList As String, Optional ByVal anyRight As Boolean = True) As Boolean
        Return permissions.hasRight(rightsList, anyRight)
    End Function

    Protected Function hasCustomization(ByVal modName As String) As Boolean
        Return permissions.hasCustomization(modName)
    End Function

    Protected Sub packageSetup(ByVal data As ASObject, Optional ByVal sessionIDs As String = "", Optional ByVal rightsList As String = _
                               "", Optional ByVal pref As String = "", Optional ByVal settingsGroups As String = "", Optional ByVal companyCounts As String = "")

        permissions.packageSetup(data, sessionIDs, rightsList, pref, settingsGroups, companyCounts)

    End Sub

    ''' <summary>
    ''' An empty rightList means "use actionRightID", while a single space means "no rights
    ''' required". Client and vendor logins always set allowClient. The check's duration in seconds
    ''' is recorded under "checkAccess".
    ''' </summary>
    Protected Function checkAccess(Optional ByVal entity As String = "",
                                       Optional ByVal entityKey As Long = 0,
                                       Optional ByVal rightList As String = "",
                                       Optional ByVal anyRight As Boolean = True,
                                       Optional ByVal allowGuest As Boolean = False,
                                       Optional ByVal allowClient As Boolean = False) As Boolean

        If response Is Nothing Then response = New ASObject
        Dim t1 As DateTime = Now

        If rightList.Length = 0 Then
            rightList = actionRightID
        ElseIf rightList = " " Then
            rightList = ""
        End If

        If Me.isClientVendorLogin Then
            allowClient = True
        End If

        Dim checkAccessResult As Boolean = permissions.checkAccess(companyKey, entity, entityKey, rightList, anyRight, allowGuest, allowClient)
        Dim t2 As DateTime = Now
        response("checkAccess") = (t2.Ticks - t1.Ticks) / 10000000
        Return checkAccessResult

    End Function

    Protected Function getGroupSettings(ByVal groupID As String) As ASObject
        Return permissions.getGroupSettings(groupID)
    End Function
    Protected Function getSettings(ByVal sessionIDs As String, Optional ByVal groupID As String = "") As ASObject
        Return permissions.getSettings(sessionIDs, groupID)
    End Function

    Protected Function loadPreferences(Optional ByVal preferences As String = "") As ASObject
        Return permissions.loadPreferences(companyKey, preferences)
    End Function
    ''' <summary>
    ''' Reads a boolean flag from the request parameters, "loaded" by default, treating it as False
    ''' when it is absent or blank.
    ''' </summary>
    Protected Function loaded(Optional ByVal loadedParmName As String = "loaded") As Boolean
        Return u.OverrideBlank(parms(loadedParmName), False)
    End Function

    ''' <summary>
    ''' These helpers pass straight through to the shared RemoteObjectRequest functions, so
    ''' subclasses can call them without a prefix.
    ''' </summary>
    Protected Function getDataTable(ByVal response As ASObject, Optional ByVal tableName As String = "table") As DataTable
        Return RemoteObjectRequest.getDataTable(response, tableName)
    End Function

    Protected Function getDataRow(ByVal response As ASObject, Optional ByVal tableName As String = "table") As DataRow
        Return RemoteObjectRequest.getDataRow(response, tableName)
    End Function

    Protected Function getASObjectFromFirstRow(ByVal response As ASObject, Optional ByVal tableName As String = "table") As ASObject
        Return RemoteObjectRequest.getASObjectFromFirstRow(response, tableName)
    End Function

    Protected Function getArrayFromDataTable(ByVal dt As DataTable) As Array
        Return RemoteObjectRequest.getArrayFromDataTable(dt)
    End Function

    Protected Function getArrayFromDataTable(ByVal response As ASObject, Optional ByVal tableName As String = "table") As Array
        Return RemoteObjectRequest.getArrayFromDataTable(response, tableName)
    End Function

    Protected Function responseErrorsExist(ByVal response As ASObject) As Boolean
        Return RemoteObjectRequest.responseErrorsExist(response)
    End Function

    Protected Function getResponseErrorMessage(ByVal response As ASObject) As String
        Return RemoteObjectRequest.getResponseErrorMessage(response)
    End Function

    Protected Function getASObjectFromDataRow(ByVal row As DataRow) As ASObject
        Return RemoteObjectRequest.getASObjectFromDataRow(row)
    End Function

    Protected Function getASObjectFromDataRow(ByVal tbl As DataTable) As ASObject
        Return RemoteObjectRequest.getASObjectFromDataRow(tbl)
    End Function

    Protected Function getASObjectFromDataRow(ByVal row As DataRowView) As ASObject
        Return RemoteObjectRequest.getASObjectFromDataRow(row)
    End Function

    Protected Function getASObjectFromDataRows(ByVal listOfRows As ArrayList) As ASObject
        Return RemoteObjectRequest.getASObjectFromDataRows(listOfRows)
    End Function

    ''' <summary>
    ''' Wraps a raw object in a DataManager and runs the same update as the overload below.
    ''' </summary>
    Public Function updateDM(ByVal dm As ASObject, ByVal tableName As String, ByVal primaryKeyField As String, ByRef insertFunction As DataManager.UpdateMethodCall, ByVal updateFunction As DataManager.UpdateMethodCall, ByVal deleteFunction As DataManager.DeleteMethodCall, Optional ByVal sortInserted As Boolean = False) As Array

        Return updateDM(New DataManager(dm), tableName, primaryKeyField, insertFunction, updateFunction, deleteFunction, sortInserted)

    End Function
    Public Function updateDM(ByVal dm As DataManager, ByVal tableName As String, ByVal primaryKeyField As String, ByRef insertFunction As DataManager.UpdateMethodCall, ByVal updateFunction As DataManager.UpdateMethodCall, ByVal deleteFunction As DataManager.DeleteMethodCall, Optional ByVal sortInserted As Boolean = False) As Array
        Return dm.update(tableName, primaryKeyField, insertFunction, updateFunction, deleteFunction, sortInserted)
    End Function

    ''' <summary>
    ''' Scans key-map rows for a matching OldKey and returns its NewKey, or 0 when none matches. A
    ''' match whose NewKey is 0 does not stop the scan.
    ''' </summary>
    Protected Function findKey(ByVal keyMapArray As Array, ByVal oldKey As Long) As Long

        Dim newKey As Long = 0
        For Each row In keyMapArray
            If row.OldKey = oldKey Then
                newKey = row.NewKey
            End If
            If newKey > 0 Then
                Exit For
            End If
        Next
        Return newKey

    End Function

    ''' <summary>
    ''' Replaces every child row for entity and entityKey with the comma-separated key list inside
    ''' one transaction. For example, "3,5" deletes the existing rows and inserts two new ones, and
    ''' an empty list only deletes. If the table has a CompanyKey column, both the delete and the
    ''' inserts are scoped to companyKey.
    ''' </summary>
    Public Function updateChildEntityTable(ByVal tbl As String, ByVal entity As String, ByVal entityKey As Long, ByVal childKeyField As String, ByVal childrenKeys As String) As Boolean

        If u.OverrideBlank(entity).Length = 0 Or u.OverrideBlank(entityKey, CLng(0)) = 0 Then
            Return False
        End If

        ' Only the column schema is used here, and it comes back even when the table has no rows.
        Dim dt As DataTable = d.ExecuteDataTable(CommandType.Text, "SELECT TOP 1 * FROM " & tbl & " (NOLOCK);")
        Dim containsCompanyKey As Boolean = False

        For Each col As DataColumn In dt.Columns
            If col.ColumnName = "CompanyKey" Then
                containsCompanyKey = True
                Exit For
            End If
        Next

        Dim sql As String = ""
        Dim children() As String = If(childrenKeys.Length = 0, New String() {}, childrenKeys.Split(","))
        ' Doubles each apostrophe so the entity text fits inside the quoted SQL literal.
        Dim safeEntity As String = entity.Replace("'", "''")

        'First remove all existing UserGroupKeys
        If containsCompanyKey Then
            sql = "DELETE " & tbl & " WHERE CompanyKey = " & companyKey.ToString() & " AND Entity = '" & safeEntity & "' AND EntityKey = " & entityKey.ToString() & ";"
        Else
            sql = "DELETE " & tbl & " WHERE Entity = '" & safeEntity & "' AND EntityKey = " & entityKey.ToString() & ";"
        End If


        For Each key In children
            Dim childKey As Long
            ' A non-numeric key returns False before any SQL runs, so nothing is deleted.
            If Not Long.TryParse(key, childKey) Then Return False
            If containsCompanyKey Then
                sql += "INSERT INTO " & tbl & "(Entity, EntityKey, " & childKeyField & ", CompanyKey) VALUES ('" & safeEntity & "', " & entityKey.ToString() & ", " & childKey.ToString() & "," & companyKey.ToString() & ");"
            Else
                sql += "INSERT INTO " & tbl & "(Entity, EntityKey, " & childKeyField & ") VALUES ('" & safeEntity & "', " & entityKey.ToString() & ", " & childKey.ToString() & ");"
            End If
        Next

        'Insert all existing UserGroupKeys
        d.AutoCloseConnection = False
        d.BeginTransaction()

        Try
            d.ExecNonQuery(CommandType.Text, sql)
        Catch ex As Exception
            d.RollbackTransaction()
            d.AutoCloseConnection = True
            Return False
        End Try

        d.CommitTransaction()
        d.AutoCloseConnection = True

        Return True

    End Function
    ''' <summary>
    ''' Same replace-all approach as updateChildEntityTable, but keyed by a named parent column
    ''' instead of Entity and EntityKey.
    ''' </summary>
    Public Function updateChildTable(ByVal tbl As String, ByVal parentKeyfield As String, ByVal parentKey As Long, ByVal childKeyField As String, ByVal childrenKeys As String) As Boolean

        If u.OverrideBlank(parentKeyfield).Length = 0 Or u.OverrideBlank(parentKey, CLng(0)) = 0 Then
            Return False
        End If

        Dim dt As DataTable = d.ExecuteDataTable(CommandType.Text, "SELECT TOP 1 * FROM " & tbl & " (NOLOCK);")
        Dim containsCompanyKey As Boolean = False

        For Each col As DataColumn In dt.Columns
            If col.ColumnName = "CompanyKey" Then
                containsCompanyKey = True
                Exit For
            End If
        Next

        Dim sql As String = ""
        Dim children() As String = If(childrenKeys.Length = 0, New String() {}, childrenKeys.Split(","))

        'First remove all existing UserGroupKeys
        If containsCompanyKey Then
            sql = "DELETE " & tbl & " WHERE " & parentKeyfield & " = " & parentKey.ToString() & " AND CompanyKey = " & companyKey.ToString() & ";"
        Else
            sql = "DELETE " & tbl & " WHERE " & parentKeyfield & " = " & parentKey.ToString() & ";"
        End If

        For Each key In children
            Dim childKey As Long
            ' A non-numeric key aborts the method before the transaction starts, leaving the table
            ' unchanged.
            If Not Long.TryParse(key, childKey) Then Return False
            If containsCompanyKey Then
                sql += "INSERT INTO " & tbl & "(" & parentKeyfield & ", " & childKeyField & ", CompanyKey) VALUES (" & parentKey.ToString() & "," & childKey.ToString() & "," & companyKey.ToString() & ");"
            Else
                sql += "INSERT INTO " & tbl & "(" & parentKeyfield & ", " & childKeyField & ") VALUES (" & parentKey.ToString() & "," & childKey.ToString() & ");"
            End If
        Next

        'Insert all existing UserGroupKeys
        d.AutoCloseConnection = False
        d.BeginTransaction()

        Try
            d.ExecNonQuery(CommandType.Text, sql)
        Catch ex As Exception
            d.RollbackTransaction()
            d.AutoCloseConnection = True
            Return False
        End Try

        d.CommitTransaction()
        d.AutoCloseConnection = True

        Return True

    End Function

End Class

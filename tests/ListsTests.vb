Imports GALTEVIO.Framework
Imports GALTEVIO.Framework.CommonFunctions

''' <summary>Request envelope, rights, responses, grid saves, link tables, standard lists and block-out days.</summary>
Public Class ListsTests

    ''' <summary>The handler's protected checks, called as a service calls them.</summary>
    Private Class Service
        Inherits RemoteObjectHandler
        ''' <summary>
        ''' Each wrapper only forwards to a protected member, so tests can call it with companyKey
        ''' and userKey set on the instance.
        ''' </summary>
        Public Function access(ByVal entity As String, ByVal key As Long, ByVal rights As String) As Boolean
            Return checkAccess(entity, key, rights)
        End Function
        Public Function lab(ByVal id As String) As Boolean
            Return hasLab(id)
        End Function
        Public Function mapped(ByVal keys As Array, ByVal oldKey As Long) As Long
            Return findKey(keys, oldKey)
        End Function
    End Class

    ''' <summary>Company 7000 with user 7001 (group 7010 holds lst_view, not lst_edit), client login 7002, two offices.</summary>
    Private Shared Sub Seed()
        ' INSERT IGNORE lets several tests call Seed against the same database without
        ' duplicate-key failures. Group 7010 is both user 7001's group and the company's default
        ' contact group.
        Sql("INSERT IGNORE INTO tCompany (CompanyKey, CompanyName, TimeZoneIndex) VALUES (7000, 'Lists Co', 85), (7005, 'Client Co', 85)",
            "INSERT IGNORE INTO tPreference (CompanyKey, Culture, IdleLogout, DefaultContactSecurityGroupKey) VALUES (7000, 1036, 45, 7010)",
            "INSERT IGNORE INTO tUser (UserKey, CompanyKey, OwnerCompanyKey, FirstName, LastName, SecurityGroupKey, TimeZoneIndex, RequestToken, ClientVendorLogin) " &
                "VALUES (7001, 7000, NULL, 'Ann', 'Lee', 7010, 85, 'tok7001', 0), (7002, 7005, 7000, 'Cy', 'Ray', NULL, 85, NULL, 1)",
            "INSERT IGNORE INTO tRight (RightKey, RightID, SetGroup) VALUES (7001, 'lst_view', 'admin'), (7002, 'lst_edit', 'admin')",
            "INSERT IGNORE INTO tRightAssigned (EntityType, EntityKey, RightKey) VALUES ('Security Group', 7010, 7001)",
            "INSERT IGNORE INTO tOffice (OfficeKey, CompanyKey, OfficeID, OfficeName) VALUES (7001, 7000, 'PAR', 'Paris'), (7002, 7000, 'LON', 'London')")
    End Sub

    ''' <summary>
    ''' The ticket travels encrypted in the authentication field. The token must match user 7001's
    ''' RequestToken for the request to pass.
    ''' </summary>
    Private Shared Function Envelope(ByVal ticket As String, ByVal token As String, ByVal ParamArray pairs() As Object) As ASObject
        ' Envelope fields are set after the pairs, so a pair with the same name is overwritten.
        Dim r As ASObject = Request(pairs)
        r("tranID") = 7
        r("app") = "platinum"
        r("requestToken") = token
        r("authentication") = New Utilities().Encrypt(ticket, True)
        Return r
    End Function

    Private Shared Function Lists(ByVal companyKey As Long, ByVal userKey As Long) As ListManager
        ' The keys are set directly on the service instead of coming from an envelope.
        Dim service As ListManager = Behind(New ListManager)
        service.companyKey = companyKey
        service.userKey = userKey
        Return service
    End Function

    <Fact>
    Public Sub RequestEnvelopeChecksTicketTokenAndClientLoginAndLogsTheCall()
        Seed()
        WebContext(registered:=True)
        Dim logged As ASObject = Envelope("7001|7000", "tok7001", "lists", "offices")
        ' methodName is what the tDBLog row checked below records in its Method column, alongside
        ' a filled EndTime.
        logged("methodName") = "loadStandardLists"
        Dim ok As ASObject = New ListManager().loadStandardLists(logged)
        ' The caller's tranID is echoed back and initTime is added.
        Assert.Equal(7, ok("tranID"))
        Assert.True(ok.ContainsKey("initTime"))
        Assert.Equal(2, CType(ok("data")("offices"), DataTable).Rows.Count)
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tDBLog WHERE UserKey = 7001 AND Method = 'loadStandardLists' AND EndTime IS NOT NULL")))

        ' A token other than tok7001 gives ErrorCode -99. A ticket that names no user and company
        ' comes back as an "Invalid Authentication" error.
        Assert.Equal(-99, New ListManager().loadStandardLists(Envelope("7001|7000", "stale", "lists", "offices"))("ErrorCode"))
        Assert.Equal("Invalid Authentication", New ListManager().loadStandardLists(Envelope("nonsense", "", "lists", "offices"))("errors")(0)("message"))

        ' A client login acting for contact 7002 of company 7000 gets the default contact group; another company may not,
        ' nor may it act for a staff user.
        Assert.False(New RemoteObjectHandler().initRequest(Envelope("7001|7000", "tok7001", "asUserKey", 1), True, True))
        Assert.True(New RemoteObjectHandler().initRequest(Envelope("7001|7000", "tok7001", "asUserKey", 7002), True, True))
        ' After the successful call, the contact carries group 7010, the company's
        ' DefaultContactSecurityGroupKey.
        Assert.Equal(7010L, CLng(Scalar("SELECT SecurityGroupKey FROM tUser WHERE UserKey = 7002")))
        Assert.False(New RemoteObjectHandler().initRequest(Envelope("7001|7099", "tok7001", "asUserKey", 7002), True, True))
    End Sub

    <Fact>
    Public Sub PackageSetupFillsSessionPrefsRightsAndCounts()
        Seed()
        ' The value is saved in user 7001's session so that packageSetup can read it back.
        Dim sess As New DBSession
        sess.Load("user", 7001)
        sess.SetValue("CalendarView", "week", False)
        sess.Save()

        Dim data As New ASObject
        Dim r As New Rights(7001, 7000)
        ' The arguments are session keys, rights separated by "|", preference columns separated by
        ' commas, and the lists to count.
        r.packageSetup(data, "CalendarView", "lst_view|lst_edit", "Culture,IdleLogout", "", "offices")
        Dim init As ASObject = data("init")
        Assert.Equal("week", init("session")("CalendarView"))
        Assert.Equal(1036, CInt(init("prefs")("Culture")))
        ' Group 7010 holds lst_view only, so lst_edit is reported as False.
        Assert.True(init("rights")("lst_view"))
        Assert.False(init("rights")("lst_edit"))
        Assert.Equal(1, init("counts")("offices"))
        ' By default hasRight is True when any listed right is held. With False, every listed
        ' right is required.
        Assert.True(r.hasRight("lst_edit|lst_view"))
        Assert.False(r.hasRight("lst_edit|lst_view", False))
        Assert.Equal(85L, r.TimeZoneIndex)

        ' getRight on a fresh instance gives the same answers without calling packageSetup first.
        Assert.True(New Rights(7001, 7000).getRight("lst_view"))
        Assert.False(New Rights(7001, 7000).getRight("lst_edit"))
    End Sub

    <Fact>
    Public Sub CheckAccessNeedsTheRightAndARecordOfTheCompany()
        Seed()
        Dim r As New Rights(7001, 7000)
        ' Office 7001 belongs to company 7000 and the user holds lst_view. Asking for lst_edit, or
        ' naming company 1, fails.
        Assert.True(r.checkAccess(7000, "tOffice", 7001, "lst_view"))
        Assert.False(r.checkAccess(7000, "tOffice", 7001, "lst_edit"))
        Assert.False(r.checkAccess(1, "tOffice", 7001))
        ' User 7002 is a client login, so it is refused unless allowClient is True.
        Assert.False(New Rights(7002, 7000).checkAccess(7000, "tOffice", 7001))
        Assert.True(New Rights(7002, 7000).checkAccess(7000, "tOffice", 7001, allowClient:=True))
        ' The company's own client company and its contact belong to it through OwnerCompanyKey.
        Sql("INSERT IGNORE INTO tCompany (CompanyKey, OwnerCompanyKey, CompanyName) VALUES (7006, 7000, 'Own Client')")
        Assert.True(r.checkAccess(7000, "tCompany", 7006, "lst_view"))
        Assert.True(r.checkAccess(7000, "tUser", 7002, "lst_view"))
        ' The same contact is refused when checked against company 7005.
        Assert.False(r.checkAccess(7005, "tUser", 7002, "lst_view"))

        ' hasLab is True for a lab listed in tLabCompany for the company. A lab not listed there
        ' stays False until the user's session holds LAB_ followed by its ID.
        Sql("INSERT IGNORE INTO tLabCompany (CompanyKey, LabID) VALUES (7000, 'lstLab')")
        Dim svc As New Service With {.companyKey = 7000, .userKey = 7001}
        Assert.True(svc.access("tOffice", 7002, "lst_view"))
        Assert.True(svc.lab("lstLab"))
        Assert.False(svc.lab("lstUserLab"))
        Dim sess As New DBSession
        sess.Load("user", 7001)
        sess.SetValue("LAB_lstUserLab", 1, False)
        sess.Save()
        Assert.True(svc.lab("lstUserLab"))
    End Sub

    <Fact>
    Public Sub ResponseCarriesFilteredTablesErrorsAndWarnings()
        Dim h As RemoteObjectHandler = Behind(New RemoteObjectHandler)
        h.initRequest(Request())
        Dim dt As New DataTable
        dt.Columns.Add("CompanyKey", GetType(Long))
        dt.Columns.Add("CompanyName")
        dt.Columns.Add("Phone")
        ' Only the listed columns are kept, so Phone is dropped from the returned table.
        h.addTable(dt, "clients", "CompanyKey,CompanyName")
        Assert.Equal({"CompanyKey", "CompanyName"}, CType(h.data("clients"), DataTable).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())

        Assert.False(h.errorsExist)
        ' rowIndex keeps its given form: the string "3" for the error, and the integer 4 read back
        ' as a Long for the warning.
        h.appendError("Name required", "row", "3")
        ' Warnings do not count as errors, so errorsExistForEntity("client") stays False.
        h.appendWarning("Check the phone", "client", 4)
        Assert.True(h.errorsExist)
        Assert.True(h.errorsExistForEntity("row"))
        Assert.False(h.errorsExistForEntity("client"))
        Assert.Equal("3", h.response("errors")(0)("rowIndex"))
        Assert.Single(h.getErrorsForEntity("row"))
        Assert.Equal(4L, h.response("warnings")(0)("rowIndex"))
    End Sub

    <Fact>
    Public Sub UpdateDMMapsEachInsertedRowToItsNewKey()
        ' These rows for company 7600 are the targets of the update and the delete.
        Sql("INSERT INTO tOffice (OfficeKey, CompanyKey, OfficeName) VALUES (7601, 7600, 'Lyon'), (7602, 7600, 'Nice')")
        Dim grid As New ASObject
        ' Negative keys mark new rows; findKey later maps each of them to the key the database
        ' gave it.
        grid("inserted") = {New ASObject From {{"OfficeKey", -2}, {"OfficeName", "Oslo"}}, New ASObject From {{"OfficeKey", -1}, {"OfficeName", "Rome"}}}
        grid("updated") = {New ASObject From {{"OfficeKey", 7601}, {"OfficeName", "Lyon Sud"}}}
        grid("deleted") = {New ASObject From {{"OfficeKey", 7602}}}
        ' The insert returns the new key via LAST_INSERT_ID, and updateDM pairs it with the row's
        ' negative key.
        Dim insert As DataManager.UpdateMethodCall = Function(row) CLng(Scalar("INSERT INTO tOffice (CompanyKey, OfficeName) VALUES (7600, '" & row("OfficeName") & "'); SELECT LAST_INSERT_ID()"))
        Dim update As DataManager.UpdateMethodCall = Function(row)
                                                         Sql("UPDATE tOffice SET OfficeName = '" & row("OfficeName") & "' WHERE OfficeKey = " & row("OfficeKey"))
                                                         Return row("OfficeKey")
                                                     End Function
        Dim delete As DataManager.DeleteMethodCall = Function(row)
                                                         Sql("DELETE FROM tOffice WHERE OfficeKey = " & row("OfficeKey"))
                                                         Return True
                                                     End Function

        Dim svc As New Service With {.companyKey = 7600, .userKey = 7001}
        Dim keys As Array = svc.updateDM(grid, "tOffice", "OfficeKey", insert, update, delete, True)
        Dim rome As Long = svc.mapped(keys, -1)
        Dim oslo As Long = svc.mapped(keys, -2)
        Assert.Equal("Rome", Scalar("SELECT OfficeName FROM tOffice WHERE OfficeKey = " & rome))
        Assert.Equal("Oslo", Scalar("SELECT OfficeName FROM tOffice WHERE OfficeKey = " & oslo))
        ' Rome (-1) got the lower key even though it is listed after Oslo (-2), so inserted rows
        ' are not handled in array order.
        Assert.True(rome < oslo)
        Assert.Equal("Lyon Sud", Scalar("SELECT OfficeName FROM tOffice WHERE OfficeKey = 7601"))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tOffice WHERE OfficeKey = 7602")))
    End Sub

    <Fact>
    Public Sub UpdateChildTableReplacesTheLinkRowsInOneTransaction()
        ' User 7005's row must survive, because only user 7001's links are replaced.
        Sql("INSERT INTO tUserGLCompanyAccess (UserKey, GLCompanyKey) VALUES (7001, 7091), (7001, 7092), (7005, 7091)")
        Dim h As RemoteObjectHandler = Behind(New RemoteObjectHandler)
        Dim linked As Func(Of String) = Function() CStr(Scalar("SELECT GROUP_CONCAT(GLCompanyKey ORDER BY GLCompanyKey) FROM tUserGLCompanyAccess WHERE UserKey = 7001"))
        ' The comma-separated list replaces the whole set of links for user 7001.
        Assert.True(h.updateChildTable("tUserGLCompanyAccess", "UserKey", 7001, "GLCompanyKey", "7093,7094,7095"))
        Assert.Equal("7093,7094,7095", linked())
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tUserGLCompanyAccess WHERE UserKey = 7005")))

        ' A non-numeric or repeated key makes the call return False and leaves the previous set
        ' untouched.
        Assert.False(h.updateChildTable("tUserGLCompanyAccess", "UserKey", 7001, "GLCompanyKey", "7096,x"))
        Assert.False(h.updateChildTable("tUserGLCompanyAccess", "UserKey", 7001, "GLCompanyKey", "7096,7096"))
        Assert.Equal("7093,7094,7095", linked())
    End Sub

    <Fact>
    Public Sub StandardListsAnswerEachListAndLeaveOutOneUnchangedSinceCheckTime()
        Seed()
        ' The sheet starts on the Sunday of the current week, since DAYOFWEEK gives 1 for Sunday,
        ' and ends today.
        Sql("INSERT INTO tTimeSheet (TimeSheetKey, UserKey, StartDate, EndDate) VALUES (7001, 7001, DATE_SUB(CURDATE(), INTERVAL DAYOFWEEK(CURDATE()) - 1 DAY), CURDATE())",
            "INSERT INTO tFieldSet (FieldSetKey, OwnerEntityKey, AssociatedEntity, FieldSetName) VALUES (7001, 7000, 'tProject', 'Print specs')")
        ' List names are separated by "|". An empty CheckTime_offices means the offices list is
        ' always sent.
        Dim data As ASObject = Lists(7000, 7001).loadStandardLists(Request("lists", "timeZones|preferences|timesheets|offices|cfFieldSets", "CheckTime_offices", ""))("data")

        Dim eastern As ASObject = CType(data("timeZones")("rows"), Object()).Cast(Of ASObject).Single(Function(z) z("index") = 35)
        Assert.Equal(-300.0, eastern("standardOffset"))
        Assert.Equal(2, eastern("daylightStart")("month"))
        Assert.Contains("serverURL", CStr(CType(data("preferences"), DataTable).Rows(0)("WebDAVServerOptions")))
        ' Eight periods come back. The second covers the seeded sheet's week and reads YES once
        ' trimmed, and the third has no sheet and is NULL.
        Dim periods As DataTable = data("timesheets")
        Assert.Equal(8, periods.Rows.Count)
        Assert.Equal("YES", CStr(periods.Rows(1)("AlreadyCreated")).Trim())
        Assert.True(IsDBNull(periods.Rows(2)("AlreadyCreated")))
        ' Offices come back ordered by name, so London precedes Paris.
        Assert.Equal({"London", "Paris"}, CType(data("offices"), DataTable).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OfficeName"))).ToArray())
        Assert.Equal("Print specs", CType(data("cfFieldSets"), DataTable).Rows(0)("FieldSetName"))

        ' A check time one minute past the database's NOW is later than any office change, so
        ' offices is left out; a long-past check time brings it back.
        Dim later As String = Scalar("SELECT DATE_FORMAT(DATE_ADD(NOW(), INTERVAL 1 MINUTE), '%Y-%m-%d %H:%i:%s')")
        Assert.False(Lists(7000, 7001).loadStandardLists(Request("lists", "offices", "CheckTime_offices", later))("data").ContainsKey("offices"))
        Assert.True(Lists(7000, 7001).loadStandardLists(Request("lists", "offices", "CheckTime_offices", "2000-01-01 00:00:00"))("data").ContainsKey("offices"))
    End Sub

    <Fact>
    Public Sub CompanyBlockoutDaysGiveOneRowADayOfEachBlockoutEvent()
        Seed()
        ' Folder 7001 has no UserKey and folder 7002 belongs to user 7001. In hours from today's
        ' midnight, Closure runs 249–299 (days 10 to 12), Night shift 358–362 (days 14 into 15)
        ' and Leave 489–490 (day 20).
        Sql("INSERT INTO tCMFolder (CMFolderKey, CompanyKey, UserKey, FolderName) VALUES (7001, 7000, NULL, 'Holidays'), (7002, 7000, 7001, 'Ann')",
            "INSERT INTO tCalendar (CalendarKey, CompanyKey, Subject, EventStart, EventEnd, BlockOutOnSchedule) VALUES " &
                "(7001, 7000, 'Closure', DATE_ADD(CURDATE(), INTERVAL 249 HOUR), DATE_ADD(CURDATE(), INTERVAL 299 HOUR), 1), " &
                "(7002, 7000, 'Party', DATE_ADD(CURDATE(), INTERVAL 249 HOUR), DATE_ADD(CURDATE(), INTERVAL 250 HOUR), 0), " &
                "(7003, 7000, 'Leave', DATE_ADD(CURDATE(), INTERVAL 489 HOUR), DATE_ADD(CURDATE(), INTERVAL 490 HOUR), 1), " &
                "(7004, 7000, 'Night shift', DATE_ADD(CURDATE(), INTERVAL 358 HOUR), DATE_ADD(CURDATE(), INTERVAL 362 HOUR), 1)",
            "INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, CMFolderKey) VALUES (7001, 'Organizer', 7001, 7001), (7002, 'Organizer', 7001, 7001), (7003, 'Organizer', 7001, 7002), (7004, 'Organizer', 7001, 7002)")
        WebContext(registered:=False)

        ' Only Closure appears. Party does not block, and Leave and Night shift sit in user 7001's
        ' folder.
        Dim days As DataTable = Lists(7000, 7001).loadStandardLists(Request("lists", "companyBlockoutDays"))("data")("companyBlockoutDays")
        Dim expected As String() = {10, 11, 12}.Select(Function(n) Today.AddDays(n).ToString("yyyyMMdd")).ToArray()
        Assert.Equal(expected, days.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CalendarDate"))).ToArray())
        Assert.All(days.Rows.Cast(Of DataRow), Sub(r)
                                                   Assert.Equal("Closure", r("Subject"))
                                                   ' Events from the company-wide folder carry UserKey
                                                   ' -1.
                                                   Assert.Equal(-1L, r("UserKey"))
                                               End Sub)

        ' This list also includes user-folder events within the given 30-day range, with UserKey
        ' 7001. Night shift yields one row for each calendar day it touches.
        Dim all As DataTable = Lists(7000, 7001).getBlockOutOnScheduleAll(False, False, Nothing, Today, Today.AddDays(30))
        Assert.Equal(7001L, all.Select("Subject = 'Leave'").Single()("UserKey"))
        Assert.Equal({14, 15}.Select(Function(n) Today.AddDays(n).ToString("yyyyMMdd")), all.Select("Subject = 'Night shift'").Select(Function(r) CStr(r("CalendarDate"))))
    End Sub

End Class

Imports GALTEVIO.Framework.CommonFunctions

''' <summary>
''' Each test signs in as the seeded account with user key 1 and company key 1. Several tests then
''' read back what login wrote, through DBSession rows keyed by entity name and that key.
''' </summary>
Public Class LoginTests

    ''' <summary>
    ''' Service replies carry their payload under the "data" member, and this unwraps it so the
    ''' assertions read the payload's fields directly.
    ''' </summary>
    Private Function Data(ByVal response As ASObject) As ASObject
        Return response("data")
    End Function

    <Fact>
    Public Sub LoginWithoutRegistrationKeyAnswersTheRegistrationError()
        ' Without a valid registration the login answers error code 99 with the fixed registration
        ' message.
        WebContext(registered:=False)
        Dim reply As ASObject = Data(New Login().login(Request("UserID", "jdoe", "Password", "Secret1!")))
        Assert.Equal(99, reply("ErrorCode"))
        Assert.Equal("Registration Error: Invalid Registration Code", reply("ErrorString"))
    End Sub

    <Fact>
    Public Sub LoginLoadsTheSessionAndRights()
        ' Two rights and a company-specific label are seeded before login, because the second half
        ' of the test expects to find them in the session rows login writes.
        Sql("INSERT INTO tRight (RightKey, RightID, SetGroup) VALUES (501, 'prj_view', 'admin'), (502, 'prj_edit', 'admin')",
            "INSERT INTO tStringCompany (CompanyKey, StringID, StringSingular, StringPlural) VALUES (1, 'Project', 'Job', 'Jobs')")
        WebContext(registered:=True)
        Dim reply As ASObject = Data(New Login().login(Request("UserID", "jdoe", "Password", "Secret1!")))
        Assert.Equal(0, reply("ErrorCode"))
        ' The authentication token decrypts to two values joined by a bar, both 1 here.
        Assert.Equal("1|1", New GALTEVIO.Framework.Utilities().Decrypt(reply("Authentication"), True))

        ' Login persists the session as separate DBSession rows, one per entity name (user,
        ' rights, strings), each loaded here by key 1.
        Dim user As New GALTEVIO.Framework.DBSession
        user.Load("user", 1)
        Assert.Equal("jdoe", user.Session("LoggedUserID"))
        Assert.Equal(1L, user.CompanyKey)
        Dim rights As New GALTEVIO.Framework.DBSession
        rights.Load("rights", 1)
        ' The seeded prj_edit right becomes a session entry that reads True.
        Assert.True(rights.Session("prj_edit"))
        Dim strings As New GALTEVIO.Framework.DBSession
        strings.Load("strings", 1)
        ' The company's plural label for Project is stored under LangP_Project, so Jobs is read
        ' back.
        Assert.Equal("Jobs", strings.Session("LangP_Project"))
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPasswordAndAnInactiveUser()
        WebContext(registered:=True)
        ' A wrong password answers code 3.
        Assert.Equal(3, Data(New Login().login(Request("UserID", "jdoe", "Password", "wrong")))("ErrorCode"))
        ' Active = 0 makes the login below answer code 4, distinct from the wrong-password code 3.
        Sql("INSERT INTO tUser (UserKey, CompanyKey, UserID, Password, Active) VALUES (61, 1, 'gone', 'jnUrd6HO2teXTYqfSYlisV8yhos_A5JnCdivGXx3fL4', 0)")
        Assert.Equal(4, Data(New Login().login(Request("UserID", "gone", "Password", "Secret1!")))("ErrorCode"))
    End Sub

    <Fact>
    Public Sub LoadSessionReturnsSessionsCultureLabsAndPortalLink()
        ' INSERT IGNORE leaves existing lab rows in place, so only the company link decides that
        ' NewLayoutDesign is on and platRedirectMobile off.
        Sql("INSERT IGNORE INTO tLab (LabID) VALUES ('NewLayoutDesign'), ('platRedirectMobile')",
            "INSERT INTO tLabCompany (CompanyKey, LabID) VALUES (1, 'NewLayoutDesign')")
        Dim style As New GALTEVIO.Framework.DBSession
        style.Load("style", 1)
        ' The culture index is written into the style session before login; index 1036 gives the
        ' dd/MM/yyyy pattern asserted below.
        style.SetValue("Culture", 1036, False)
        style.Save()
        WebContext(registered:=True)
        Call New Login().login(Request("UserID", "jdoe", "Password", "Secret1!"))

        ' loadSession reads what the preceding login stored, so it must run after that call.
        Dim reply As ASObject = Data(Behind(New Login).loadSession(Request()))
        Assert.Equal("dd/MM/yyyy", reply("culture")("ShortDatePattern"))
        Assert.Equal(1, reply("labs")("NewLayoutDesign"))
        Assert.Equal(0, reply("labs")("platRedirectMobile"))
        Assert.Equal(30, CInt(reply("IdleLogout")))
        Assert.Contains("UserID=jdoe", New GALTEVIO.Framework.Utilities().Decrypt(reply("portalQS"), True))
        ' Only a lower bound on the listed sessions is asserted, so extra session rows do not
        ' break the test.
        Assert.True(CType(reply("sessions"), DataTable).Rows.Count >= 3)
        ' reloadLabs must agree with the lab flags loadSession returned.
        Assert.Equal(0, Data(Behind(New Login).reloadLabs(Request()))("labs")("platRedirectMobile"))
    End Sub

    <Fact>
    Public Sub GetCultureGivesTheFormatsOfTheCulture()
        ' getCulture takes the culture index directly, with no login, and gives the same pattern
        ' as loadSession for index 1036.
        Dim culture As ASObject = Data(Behind(New Login).getCulture(Request("cultureIndex", 1036)))("culture")
        Assert.Equal("dd/MM/yyyy", culture("ShortDatePattern"))
        ' Day name lists come back flattened into one bar-separated string.
        Assert.Contains("|", culture("ShortDayNames"))
    End Sub

    <Fact>
    Public Sub SavePasswordChecksConfirmationFormatAndHistory()
        ' The current password "old" is stored through Encrypt, and a minimum length of 8 is set
        ' for the format check.
        Sql("INSERT INTO tUser (UserKey, CompanyKey, UserID, Password, Active) VALUES (62, 1, 'pat', '" & New GALTEVIO.Framework.Utilities().Encrypt("old", True, False, False) & "', 1)",
            "UPDATE tPreference SET PwdMinLength = 8 WHERE CompanyKey = 1")
        ' Each call returns only the reply's ErrorCode; the calls share database state, so their
        ' order matters.
        Dim save = Function(password As String, newPassword As String, confirm As String) Data(New Login().SavePassword(Request("UserID", "pat", "Password", password, "NewPassword", newPassword, "ConfirmPassword", confirm)))("ErrorCode")
        Assert.Equal(11, save("old", "N3w!pass", "other"))
        Assert.Equal(3, save("guess", "N3w!pass", "N3w!pass"))
        ' "short" has 5 characters, under the minimum of 8, so it fails with 12.
        Assert.Equal(12, save("old", "short", "short"))
        ' This first valid change stores N3w!pass, which the next step and the final login depend
        ' on.
        Assert.Equal(0, save("old", "N3w!pass", "N3w!pass"))
        ' Reusing the now-current password is refused with 13.
        Assert.Equal(13, save("N3w!pass", "N3w!pass", "N3w!pass"))
        ' The minimum length is cleared, then login is retried to prove the new password was
        ' stored.
        Sql("UPDATE tPreference SET PwdMinLength = NULL WHERE CompanyKey = 1")
        WebContext(registered:=True)
        Assert.Equal(0, Data(New Login().login(Request("UserID", "pat", "Password", "N3w!pass")))("ErrorCode"))
    End Sub

    <Fact>
    Public Sub CompanyLoginSettingsGiveTheLogo()
        Assert.Equal("demo-logo.png", New Login().getCompanyLoginSettings(Request("CompanyKey", 1))("LogoName"))
    End Sub

    <Fact>
    Public Sub SystemMessagesListTheOpenOnes()
        ' One message spans the current moment; the other ended eight days ago, so only the first
        ' should be listed.
        Sql("INSERT INTO tSystemMessage (Subject, StartDate, EndDate) VALUES ('Upgrade tonight', NOW() - INTERVAL 1 DAY, NOW() + INTERVAL 1 DAY), ('Old news', NOW() - INTERVAL 9 DAY, NOW() - INTERVAL 8 DAY)")
        Dim table As DataTable = Data(Behind(New Login).getSystemMessages(Request()))("table")
        Assert.Equal({"Upgrade tonight"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Subject"))).ToArray())
    End Sub

    <Fact>
    Public Sub SaveSessionValuesStoresItemsAndWholeSessions()
        Dim items As New ASObject
        items("CalendarView") = "week"
        ' UpdatedItems sets single keys in the calendar session of entity key 1.
        Behind(New Login).saveSessionValues(Request("Entity", "calendar", "EntityKey", 1, "UpdatedItems", items))
        Dim calendar As New GALTEVIO.Framework.DBSession
        calendar.Load("calendar", 1)
        Assert.Equal("week", calendar.Session("CalendarView"))

        ' With saveAll the Data JSON is stored as the grid session, so its Columns member reads
        ' back as a plain value.
        Behind(New Login).saveSessionValues(Request("Entity", "grid", "EntityKey", 1, "saveAll", True, "Data", "{""Columns"":""a,b""}"))
        Dim grid As New GALTEVIO.Framework.DBSession
        grid.Load("grid", 1)
        Assert.Equal("a,b", grid.Session("Columns"))
    End Sub

End Class

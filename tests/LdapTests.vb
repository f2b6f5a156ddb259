Imports GALTEVIO.Framework
Imports GALTEVIO.Framework.CommonFunctions

''' <summary>
''' Directory sign-on against the slapd that db/start-slapd.sh starts with db/directory.ldif.
''' </summary>
Public Class LdapTests

    ''' <summary>
    ''' Supplies the directory server and port from app settings, and the encrypted admin password
    ''' handed to LDAP.
    ''' </summary>
    Private ReadOnly u As New Utilities
    Private Const RootDN As String = "dc=galtevio,dc=test"
    Private Const Admin As String = "cn=admin,dc=galtevio,dc=test"

    ''' <summary>
    ''' Every directory test runs with a registered web context.
    ''' </summary>
    Public Sub New()
        WebContext(registered:=True)
    End Sub

    ''' <summary>
    ''' Port 0 means the LDAPPort app setting; any other value overrides it, as the unreachable port
    ''' 1 does below. The other constructor arguments are the same for every test.
    ''' </summary>
    Private Function Directory(Optional ByVal port As Integer = 0, Optional ByVal adminPassword As String = "admin-secret") As LDAP
        Return New LDAP(u.GetAppSetting("LDAPServer"), RootDN, 5, If(port = 0, CInt(u.GetAppSetting("LDAPPort")), port), Admin, u.Encrypt(adminPassword, True), False, "uid", 3, 2)
    End Function

    ''' <summary>A company whose SSO settings point at the test directory.</summary>
    Private Sub SsoCompany(ByVal companyKey As Integer, ByVal prefix As String, ByVal sslMode As String, ByVal portSetting As String)
        ' Writes the company and its tPreference row. The prefix is the first label of the host
        ' later passed to validateLogin, SSL mode and port setting choose the connection, and the
        ' attribute columns name the directory fields copied into the user row.
        Sql($"INSERT INTO tCompany (CompanyKey, CompanyName) VALUES ({companyKey}, 'Directory {companyKey}')",
            $"INSERT INTO tPreference (CompanyKey, SSOURLPrefix, LDAPServer, LDAPPort, LDAPRootDN, LDAPAdminUserID, LDAPAdminPassword, LDAPSSLMode,
                LDAPFirstNameAttr, LDAPLastNameAttr, LDAPEmailAttr, LDAPPhoneAttr, LDAPSecurityGroupAttr, LDAPClientAttr)
              VALUES ({companyKey}, '{prefix}', '{u.GetAppSetting("LDAPServer")}', {u.GetAppSetting(portSetting)}, '{RootDN}', '{Admin}',
                '{u.Encrypt("admin-secret", True)}', '{sslMode}', 'givenName', 'sn', 'mail', 'telephoneNumber', 'employeeType', 'o')")
    End Sub

    <Fact>
    Public Sub LdapAuthenticatesAUserAndReadsTheirAttributes()
        Dim directoryUser As LDAP = Directory()
        ' After a successful Authenticate, the instance answers attribute lookups by name. An
        ' attribute the entry lacks reads as an empty string.
        Assert.Equal(LDAP.AuthenticateResult.Validated, directoryUser.Authenticate("ann.ldap", "Ann-Secret1"))
        Assert.Equal("ann.ldap@galtevio.test", directoryUser("mail"))
        Assert.Equal("", directoryUser("pager"))
    End Sub

    <Fact>
    Public Sub LdapRefusesAWrongPasswordAnUnknownUserABadAdminAndADownServer()
        ' Each failure has its own result: wrong password, unknown user, wrong admin password and
        ' unreachable server.
        Assert.Equal(LDAP.AuthenticateResult.InvalidPassword, Directory().Authenticate("ann.ldap", "wrong"))
        Assert.Equal(LDAP.AuthenticateResult.LDAPUserNotFound, Directory().Authenticate("nobody.ldap", "Ann-Secret1"))
        ' One instance can succeed for one user and then report an unknown user for another, so an
        ' earlier success does not carry over.
        Dim reused As LDAP = Directory()
        Assert.Equal(LDAP.AuthenticateResult.Validated, reused.Authenticate("ann.ldap", "Ann-Secret1"))
        Assert.Equal(LDAP.AuthenticateResult.LDAPUserNotFound, reused.Authenticate("nobody.ldap", "Ann-Secret1"))
        Assert.Equal(LDAP.AuthenticateResult.InvalidAdminCredentials, Directory(adminPassword:="wrong").Authenticate("ann.ldap", "Ann-Secret1"))
        Dim down As LDAP = Directory(port:=1)
        ' A connection failure also leaves a readable message in ErrorString.
        Assert.Equal(LDAP.AuthenticateResult.ServerError, down.Authenticate("ann.ldap", "Ann-Secret1"))
        Assert.Contains("Invalid LDAP Server information", down.ErrorString)
    End Sub

    <Fact>
    Public Sub SignInOnTheCompanysSsoSiteCreatesTheUserFromTheDirectoryOverLdaps()
        ' Implicit mode with the LDAPSPort setting makes this sign-in go over LDAPS.
        SsoCompany(12001, "dirco", "Implicit", "LDAPSPort")
        Sql("INSERT INTO tCompany (CompanyKey, CompanyName, OwnerCompanyKey) VALUES (12002, 'Client Co', 12001)",
            "INSERT INTO tSecurityGroup (SecurityGroupKey, CompanyKey, GroupName) VALUES (12001, 12001, 'Staff')")
        ' No tUser row exists for ann.ldap yet, so signing in through the company's host creates
        ' one from the directory entry.
        Dim reply As ASObject = New Functions().validateLogin("ann.ldap", "Ann-Secret1", "", "dirco.galtevio.test")
        Assert.Equal(0, reply("ErrorCode"))
        Dim row As DataRow = New DAL().ExecuteDataRow(CommandType.Text, "SELECT * FROM tUser WHERE UserID = 'ann.ldap'")
        Assert.Equal(reply("UserKey"), row("UserKey"))
        Assert.Equal({"Ann", "Lee", "ann.ldap@galtevio.test", "555-0101"}, {row("FirstName"), row("LastName"), row("Email"), row("Phone1")})
        ' The new user lands in client company 12002, owned by 12001, and in security group 12001,
        ' which are the only such rows seeded for this company.
        Assert.Equal({12002, 12001, 12001}, {row("CompanyKey"), row("OwnerCompanyKey"), row("SecurityGroupKey")})
        ' A wrong password comes back as ErrorCode 3 rather than an exception.
        Assert.Equal(3, New Functions().validateLogin("ann.ldap", "wrong", "", "dirco.galtevio.test")("ErrorCode"))
    End Sub

    <Fact>
    Public Sub LoginOfAnSsoCompanysUserChecksTheDirectoryAndUpdatesTheRow()
        ' Empty prefix and SSL mode with the plain LDAP port, for a user whose row already exists.
        SsoCompany(12003, "", "", "LDAPPort")
        Sql("INSERT INTO tUser (UserKey, CompanyKey, UserID, Email, Active) VALUES (12003, 12003, 'bob.ldap', 'old@galtevio.test', 1)")
        Dim reply As ASObject = New Login().login(Request("UserID", "bob.ldap", "Password", "Bob-Secret1"))("data")
        Assert.Equal(0, reply("ErrorCode"))
        ' Signing in replaces the stale Email with the directory's mail value.
        Assert.Equal("bob.ldap@galtevio.test", Scalar("SELECT Email FROM tUser WHERE UserKey = 12003"))
        reply = New Login().login(Request("UserID", "bob.ldap", "Password", "wrong"))("data")
        Assert.Equal(3, reply("ErrorCode"))
        Assert.Contains("Invalid login information", reply("ErrorString"))
    End Sub

End Class

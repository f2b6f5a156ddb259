' Authenticates a user ID and password against a directory server, following the same steps as the
' LDAP class but using the IPWorks SSL component on the non-AD route, with its SSL start mode
' picked by name at construction. With UseAD set, System.DirectoryServices binds with the
' administrator account, finds the user under the root DN and binds again as that entry. Otherwise
' the Ldaps component performs the same admin bind, search and user bind. Results come back as
' AuthenticateResult values, messages accumulate in ErrorString, and the default property reads
' attributes once Authenticate has run.
Imports System.DirectoryServices
Imports System.Web.HttpContext
Imports nsoftware.IPWorksSSL

Public Class LDAPS

    ''' <summary>
    ''' Negative members cover server, admin and lookup failures; zero is a rejected password and
    ''' one is success.
    ''' </summary>
    Public Enum AuthenticateResult
        ServerError = -3
        InvalidAdminCredentials = -2
        LDAPUserNotFound = -1
        InvalidPassword = 0
        Validated = 1
    End Enum

    ''' <summary>
    ''' Positive ServerPort and Timeout override 389 and 10; zero or negative values keep the
    ''' defaults. The admin password is stored decrypted.
    ''' </summary>
    Public Sub New(ServerName$, RootDN$, Timeout%, ServerPort As Integer, AdminUserID As String, AdminPassword As String, UseAD As Boolean, SearchAttr As String, SSLMode As String, Version As Integer, SearchScope As Short)
        msServerName = ServerName
        If ServerPort > 0 Then miServerPort = ServerPort
        msRootDN = RootDN
        If Timeout > 0 Then miTimeout = Timeout
        msAdminUserID = AdminUserID
        msAdminPassword = u.Decrypt(AdminPassword, True, False)
        mbUseAD = UseAD
        msSearchAttr = SearchAttr
        miSearchScope = SearchScope
        If Not mbUseAD Then
            Try
                moLDAP = New Ldaps
                moLDAP.RuntimeLicense = "YOUR_IPWORKSSSL_RUNTIME_LICENSE"
                moLDAP.LDAPVersion = Version
                Select Case SSLMode
                    Case "Automatic"
                        moLDAP.SSLStartMode = LdapsSSLStartModes.sslAutomatic
                    Case "Explicit"
                        moLDAP.SSLStartMode = LdapsSSLStartModes.sslExplicit
                    Case "Implicit"
                        moLDAP.SSLStartMode = LdapsSSLStartModes.sslImplicit
                    Case "None"
                        moLDAP.SSLStartMode = LdapsSSLStartModes.sslNone
                End Select
            Catch err As Exception
                msErrorString &= "Unable to create LDAP object"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rewrites \, *, (, ) and NUL as \5c, \2a, \28, \29 and \00 so the user ID is matched
    ''' literally inside a filter; user(1) becomes user\281\29. The backslash goes first so escapes
    ''' produced later are not rewritten. Nothing returns Nothing.
    ''' </summary>
    Private Shared Function EscapeFilter(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    Function Authenticate(UserID$, Password$) As AuthenticateResult
        ' A blank password is refused before any directory call is made.
        If String.IsNullOrEmpty(Password) Then
            msErrorString &= "Invalid login information"
            Return AuthenticateResult.InvalidPassword
        End If
        ' Each path inside this block returns, so control reaches the Ldaps code only when UseAD
        ' is false.
        If mbUseAD Then
            Dim sLDAPServer$ = "LDAP://" & msServerName
            Dim sLDAPServerRoot$ = sLDAPServer
            If miServerPort <> 389 Then
                sLDAPServer &= ":" & miServerPort
                sLDAPServerRoot &= ":" & miServerPort
            End If

            Dim sAdmin, sRootDN As String
            ' An admin ID such as svc/OU=Admins is split into the bind name and the DN used for
            ' the admin bind path; searching still uses the configured root DN.
            If msAdminUserID.IndexOf("/", System.StringComparison.CurrentCulture) > -1 Then
                Dim saAdmin As String()
                saAdmin = msAdminUserID.Split("/")
                If saAdmin.Length > 0 Then
                    sAdmin = saAdmin(0)
                    sRootDN = saAdmin(1)
                End If
            Else
                sAdmin = msAdminUserID
                sRootDN = msRootDN
            End If
            sLDAPServerRoot &= "/" & sRootDN
            sLDAPServer &= "/" & msRootDN
            Dim deServer As New DirectoryEntry(sLDAPServerRoot)
            With deServer
                .Username = sAdmin
                .Password = msAdminPassword
            End With

            Try
                ' Touching NativeObject makes the admin bind happen immediately, so a rejected
                ' admin login throws into the outer Catch.
                Dim direEntry = deServer.NativeObject

                deServer.Path = sLDAPServer
                ' The searcher is disposed when the Using block exits, including through the
                ' Return statements inside it.
                Using ds As New DirectorySearcher(deServer)
                ' With a search attribute set, only that attribute is searched. Without one, cn is
                ' tried first and uid only when cn found nothing.
                If msSearchAttr.Length > 0 Then
                    With ds
                        .Filter = msSearchAttr & "=" & EscapeFilter(UserID)
                        mResult = .FindOne
                    End With
                Else
                    With ds
                        .Filter = "cn=" & EscapeFilter(UserID)
                        mResult = .FindOne
                        If IsNothing(mResult) Then
                            .Filter = "uid=" & EscapeFilter(UserID)
                            mResult = .FindOne
                        End If
                    End With
                End If
                ' The search result is kept in mResult because GetAttribute reads it after a
                ' successful lookup.
                If IsNothing(mResult) Then
                    Return AuthenticateResult.LDAPUserNotFound
                Else
                    ' The user is verified by binding a fresh entry at the found path with the
                    ' user's own ID and password. A failed bind throws from NativeObject and maps
                    ' to InvalidPassword.
                    Dim validate As New DirectoryEntry(mResult.Path)
                    With validate
                        .Username = UserID
                        .Password = Password
                    End With
                    Try
                        direEntry = validate.NativeObject
                        Return AuthenticateResult.Validated
                    Catch
                        msErrorString &= "Invalid login information  - 009"
                        Return AuthenticateResult.InvalidPassword
                    Finally
                        validate.Dispose()
                    End Try
                End If
                End Using

            Catch ex As Exception
                ' Failures anywhere in the admin bind or the user search land here and are
                ' reported as InvalidAdminCredentials.
                msErrorString &= "Administrator Login not valid for LDAP server."
                Return AuthenticateResult.InvalidAdminCredentials
            Finally
                deServer.Dispose()
            End Try
        End If
        ' Ldaps route: bind as the admin DN, search under the root DN, then bind as the user, with
        ' a ResultCode of zero marking success at each bind.
        Try
            With moLDAP
                .ServerName = msServerName
                .ServerPort = miServerPort
                .SearchScope = miSearchScope
                .DN = msAdminUserID
                .Password = msAdminPassword
                .Timeout = miTimeout
                .Bind()
                If .ResultCode = 0 Then
                    ' The root DN becomes the search base. Clearing msUserDN means a non-empty
                    ' value afterwards can only come from OnSearchResult.
                    .DN = msRootDN
                    msUserDN = ""
                    If msSearchAttr.Length > 0 Then
                        .Search(msSearchAttr & "=" & EscapeFilter(UserID))
                    End If
                    ' Even when a configured attribute was searched and missed, the cn and then
                    ' uid searches still run here.
                    If msUserDN.Length() = 0 Then
                        .Search("cn=" & EscapeFilter(UserID))
                        If msUserDN.Length() = 0 Then
                            .Search("uid=" & EscapeFilter(UserID))
                        End If
                    End If
                    If msUserDN.Length() > 0 Then
                        .DN = msUserDN
                        .Password = Password
                        ' Binding as the located DN with the supplied password is the actual
                        ' credential check.
                        .Bind()
                        If .ResultCode = 0 Then
                            mAttributes = .Attributes
                            .Unbind()
                            Return AuthenticateResult.Validated
                        Else
                            msErrorString &= "Invalid login information - 010"
                            .Unbind()
                            Return AuthenticateResult.InvalidPassword
                        End If
                    Else
                        .Unbind()
                        Return AuthenticateResult.LDAPUserNotFound
                    End If
                Else
                    msErrorString &= "Administrator Login not valid for LDAP server."
                    .Unbind()
                    Return AuthenticateResult.InvalidAdminCredentials
                End If
            End With
        Catch ex As Exception
            ' Exceptions on this route become ServerError, with the exception message appended
            ' after an HTML line break.
            msErrorString &= "Invalid LDAP Server information<br>" & ex.Message
            moLDAP.Unbind()
            Return AuthenticateResult.ServerError
        End Try
    End Function
    ReadOnly Property ErrorString As String
        Get
            Return msErrorString
        End Get
    End Property
    ''' <summary>
    ''' On the AD route it takes the first value of the property from mResult, or an empty string
    ''' when there is none. On the Ldaps route the component's Attr supplies the value.
    ''' </summary>
    Default ReadOnly Property GetAttribute(attribute As String) As String
        Get
            If mbUseAD Then
                Dim myResults = mResult.Properties(attribute)
                If myResults.Count > 0 Then
                    Return myResults(0)
                Else
                    Return ""
                End If
            Else
                Return moLDAP.Attr(attribute)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Declared WithEvents so the handlers below receive search results and errors raised during
    ''' Bind and Search.
    ''' </summary>
    Protected WithEvents moLDAP As Ldaps
    Dim mAttributes As LDAPAttributeList
    Dim mResult As DirectoryServices.SearchResult

    ''' <summary>
    ''' ErrorString is built only by appending, so messages from earlier calls remain. msUserDN is
    ''' set by the search handler.
    ''' </summary>
    Private msServerName$ = "",
            miServerPort% = 389,
            msRootDN$ = "",
            miTimeout% = 10,
            msAdminUserID$ = "",
            msAdminPassword$ = "",
            msErrorString$ = "",
            msUserDN$ = "",
            mbUseAD As Boolean,
            msSearchAttr$ = "",
            miSearchScope As Short,
            u As New Utilities

    ''' <summary>
    ''' Fires once per returned entry and overwrites msUserDN each time, so the last match is the
    ''' one bound.
    ''' </summary>
    Private Sub moLDAP_OnSearchResult(sender As Object, e As LdapsSearchResultEventArgs) Handles moLDAP.OnSearchResult
        msUserDN = e.DN
    End Sub
    ''' <summary>
    ''' Appends the component's error description to ErrorString without a separator.
    ''' </summary>
    Private Sub moLDAP_OnError(sender As Object, e As LdapsErrorEventArgs) Handles moLDAP.OnError
        msErrorString &= e.Description
    End Sub

End Class

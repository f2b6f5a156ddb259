' Checks a user ID and password against a directory server by one of two routes chosen at
' construction: System.DirectoryServices when UseAD is set, otherwise the IPWorks Ldap component.
' Both routes run in the same order: bind with the stored administrator account, search under the
' root DN for the user, then bind again as the found entry with the supplied password. The outcome
' is an AuthenticateResult. Failure text piles up in ErrorString, and the default property reads
' attributes left by the most recent Authenticate call.
Imports System.DirectoryServices
Imports System.Web.HttpContext
Imports nsoftware.IPWorks

Public Class LDAP

    ''' <summary>
    ''' Server, admin-bind and user-lookup failures are negative. InvalidPassword is zero and
    ''' Validated is the only positive value.
    ''' </summary>
    Public Enum AuthenticateResult
        ServerError = -3
        InvalidAdminCredentials = -2
        LDAPUserNotFound = -1
        InvalidPassword = 0
        Validated = 1
    End Enum

    ''' <summary>
    ''' ServerPort and Timeout replace the defaults of 389 and 10 only when positive, so passing 0
    ''' keeps them. The admin password arrives encrypted and is decrypted once here. The IPWorks
    ''' component is built only for the non-AD route; if building it fails, a message is appended to
    ''' ErrorString instead of an exception escaping.
    ''' </summary>
    Public Sub New(ServerName$, RootDN$, Timeout%, ServerPort As Integer, AdminUserID As String, AdminPassword As String, UseAD As Boolean, SearchAttr As String, Version As Integer, SearchScope As Short)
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
                moLDAP = New Ldap
                moLDAP.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
                moLDAP.LDAPVersion = Version
            Catch err As Exception
                msErrorString &= "Unable to create LDAP object"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Escapes filter metacharacters as a backslash and two hex digits so a user ID is matched
    ''' literally, not read as filter syntax; a*b becomes a\2ab. The backslash must be replaced
    ''' first, or the backslashes added by the later replacements would be escaped again. Nothing
    ''' passes through unchanged.
    ''' </summary>
    Private Shared Function EscapeFilter(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    Function Authenticate(UserID$, Password$) As AuthenticateResult
        ' An empty or missing password is rejected up front, without contacting any server.
        If String.IsNullOrEmpty(Password) Then
            msErrorString &= "Invalid login information"
            Return AuthenticateResult.InvalidPassword
        End If
        ' Every path inside this block returns, so the IPWorks code below runs only when UseAD is
        ' off.
        If mbUseAD Then
            Dim sLDAPServer$ = "LDAP://" & msServerName
            If miServerPort <> 389 Then
                sLDAPServer &= ":" & miServerPort
            End If
            Dim sLDAPServerRoot$ = sLDAPServer

            Dim sAdmin, sRootDN As String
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
                ' Reading NativeObject forces the admin bind to happen now, so bad admin
                ' credentials throw here and reach the outer Catch.
                Dim direEntry = deServer.NativeObject

                deServer.Path = sLDAPServer
                Using ds As New DirectorySearcher(deServer)
                ' A configured search attribute is tried on its own; only when none is configured
                ' does the search fall back from cn to uid. With attribute sAMAccountName and ID
                ' user1, the filter is sAMAccountName=user1.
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
                End Using
                ' mResult stays in the field after Authenticate returns, because the default
                ' property reads the user's attributes from it.
                If IsNothing(mResult) Then
                    Return AuthenticateResult.LDAPUserNotFound
                Else
                    ' The password check is a second bind: a new entry at the found path, using
                    ' the user ID and the supplied password, whose NativeObject throws when that
                    ' bind fails.
                    Dim validate As New DirectoryEntry(mResult.Path)
                    With validate
                        .Username = UserID
                        .Password = Password
                    End With
                    Try
                        direEntry = validate.NativeObject
                        Return AuthenticateResult.Validated
                    Catch
                        msErrorString &= "Invalid login information  - 007"
                        Return AuthenticateResult.InvalidPassword
                    Finally
                        validate.Dispose()
                    End Try
                End If

            Catch ex As Exception
                Dim sTrace As String = ex.StackTrace
                ' Any exception in the admin bind or the search, not only a credential failure, is
                ' reported as InvalidAdminCredentials.
                msErrorString &= "Administrator Login not valid for LDAP server."
                Return AuthenticateResult.InvalidAdminCredentials
            Finally
                deServer.Dispose()
            End Try
        End If
        ' Non-AD route: admin bind, search, then user bind, all on the same component, with a
        ' ResultCode of zero meaning success at each bind.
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
                    ' Setting DN to the root DN makes it the search base. msUserDN is cleared so
                    ' that only the OnSearchResult handler can mark a hit.
                    .DN = msRootDN
                    msUserDN = ""
                    If msSearchAttr.Length > 0 Then
                        .Search(msSearchAttr & "=" & EscapeFilter(UserID))
                    End If
                    ' Unlike the AD route, a configured attribute that finds nothing still falls
                    ' back to cn and then uid.
                    If msUserDN.Length() = 0 Then
                        .Search("cn=" & EscapeFilter(UserID))
                        If msUserDN.Length() = 0 Then
                            .Search("uid=" & EscapeFilter(UserID))
                        End If
                    End If
                    If msUserDN.Length() > 0 Then
                        .DN = msUserDN
                        .Password = Password
                        .Bind()
                        If .ResultCode = 0 Then
                            mAttributes = .Attributes
                            .Unbind()
                            Return AuthenticateResult.Validated
                        Else
                            msErrorString &= "Invalid login information  - 008"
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
            ' Any exception on this route becomes ServerError, with its message appended after an
            ' HTML line break.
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
    ''' On the AD route it returns the first value of the named property from the stored search
    ''' result, or an empty string when the property has no values. Otherwise it asks the IPWorks
    ''' component directly.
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
    Protected WithEvents moLDAP As Ldap
    Dim mAttributes As LDAPAttributeList
    Dim mResult As DirectoryServices.SearchResult

    ''' <summary>
    ''' msUserDN is written only by the search handler. msErrorString only grows, since nothing here
    ''' resets it between calls.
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
    ''' Runs for each entry a Search returns, and each call overwrites msUserDN, so with several
    ''' matches the last DN received is the one bound.
    ''' </summary>
    Private Sub moLDAP_OnSearchResult(sender As Object, e As LdapSearchResultEventArgs) Handles moLDAP.OnSearchResult
        msUserDN = e.DN
    End Sub
    ''' <summary>
    ''' Component errors are appended, with no separator, to the same ErrorString that Authenticate
    ''' writes.
    ''' </summary>
    Private Sub moLDAP_OnError(sender As Object, e As LdapErrorEventArgs) Handles moLDAP.OnError
        msErrorString &= e.Description
    End Sub
End Class

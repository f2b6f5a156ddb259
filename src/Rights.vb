Imports com.TheSilentGroup.Fluorine
Public Class Rights
    ''' <summary>
    ''' Shared data-access object for every query here except GetUserRow. Each method clears its
    ''' parameters before adding its own, so parameters from one call do not leak into the next.
    ''' </summary>
    Private d As New DAL
    Private u As New Utilities
    ''' <summary>
    ''' Cache of right ID to Boolean, filled by loadRights and getRight and never cleared, so later
    ''' lookups reuse earlier answers. loadRights returns this same object.
    ''' </summary>
    Public right As New ASObject
    Private _userKey As Long
    Private _companyKey As Long
    Private _prefs As DataRow
    ''' <summary>
    ''' Lowercased Customizations preference, fetched by hasCustomization while this is empty.
    ''' </summary>
    Private mods As String = ""
    Public user As DataRow
    ''' <summary>
    ''' Starts empty and is replaced only when GetUserRow finds a row. FullName, Email, Admin and
    ''' ClientLogin read from it.
    ''' </summary>
    Private asUser As New ASObject
    Public Const ACCESS_CLIENT = "CLIENT"
    Public Const ACCESS_ACTIVITY = "tActivity"
    Public Const ACCESS_MENU = "tAppMenu"
    Public Const ACCESS_BILLINGWORKSHEET = "tBilling"
    Public Const ACCESS_CALENDAR_REPORT = "tCalendarReport"
    Public Const ACCESS_CALENDAR_TYPE = "tCalendarType"
    Public Const ACCESS_CAMPAIGN = "tCampaign"
    Public Const ACCESS_CC_ENTRY = "tCCEntry"
    Public Const ACCESS_RECEIPT = "tCheck"
    Public Const ACCESS_COMPANY = "tCompany"
    Public Const ACCESS_COMPANY_MEDIA = "tCompanyMedia"
    Public Const ACCESS_DEPOSIT = "tDeposit"
    Public Const ACCESS_ESTIMATE = "tEstimate"
    Public Const ACCESS_EXPENSE_ENVELOPE = "tExpenseEnvelope"
    Public Const ACCESS_FORECAST = "tForecast"
    Public Const ACCESS_GLACCOUNT = "tGLAccount"
    Public Const ACCESS_GLACCOUNTREC = "tGLAccountRec"
    Public Const ACCESS_GLCLASS = "tClass"
    Public Const ACCESS_GLCOMPANY = "tGLCompany"
    Public Const Access_GLBudget = "tGLBudget"
    Public Const ACCESS_INVOICE = "tInvoice"
    Public Const ACCESS_JE = "tJournalEntry"
    Public Const ACCESS_OPPORTUNITY = "tLead"
    Public Const ACCESS_MARKETINGLIST = "tMarketingList"
    Public Const ACCESS_MEDIA_ESTIMATE = "tMediaEstimate"
    Public Const ACCESS_PAYMENT = "tPayment"
    Public Const ACCESS_PROJECT = "tProject"
    Public Const ACCESS_PO = "tPurchaseOrder"
    Public Const ACCESS_LISTING = "tReport"
    Public Const ACCESS_REQUEST = "tRequest"
    Public Const ACCESS_RETAINER = "tRetainer"
    Public Const ACCESS_DELIVERABLE = "tReviewDeliverable"
    Public Const ACCESS_REVIEWROUND = "tReviewRound"
    Public Const ACCESS_SECURITY_GROUP = "tSecurityGroup"
    Public Const ACCESS_TASK = "tTask"
    Public Const ACCESS_TASK_USER = "tTaskUser"
    ''' <summary>
    ''' Has the same value as ACCESS_TASK_USER, so both constants name one entity.
    ''' </summary>
    Public Const ACCESS_TASKASSIGNMENT = "tTaskUser"
    Public Const ACCESS_TIMESHEET = "tTimesheet"
    Public Const ACCESS_USER = "tUser"
    Public Const ACCESS_CONTACT = "tUser_Contact"
    Public Const ACCESS_LEAD = "tUserLead"
    Public Const ACCESS_EMPLOYEE = "tUser_Employee"
    Public Const ACCESS_VOUCHER = "tVoucher"
    Public Const ACCESS_CC_VOUCHER = "vPayment"

    ''' <summary>
    ''' When loadUser is true the user row is read at once, so user, asUser and the user-based
    ''' properties are ready after construction.
    ''' </summary>
    Public Sub New(userKey As Long, companyKey As Long, Optional loadUser As Boolean = True)
        _userKey = userKey
        _companyKey = companyKey
        If loadUser Then GetUserRow(_userKey)
    End Sub

    ''' <summary>
    ''' Leaves the company key at 0, which Pref and hasCustomization then use. packageSetup also
    ''' uses it when no user row is loaded.
    ''' </summary>
    Public Sub New(userKey As Long, Optional loadUser As Boolean = True)
        _userKey = userKey
        If loadUser Then GetUserRow(_userKey)
    End Sub

    Public Function loadRights(Optional ByVal rightIDs As String = "", Optional setGroup As String = "") As ASObject
        ' "all" is treated as no filter, so every returned row is stored.
        If rightIDs = "all" Then rightIDs = ""

        ' Wraps the list in pipes so each ID is matched whole: "a,bc" becomes "|a|bc|", which
        ' contains "|bc|" but not "|b|".
        If rightIDs.Length > 0 Then rightIDs = "|" & rightIDs.Replace(",", "|") & "|"
        d.RemoveParameters()
        d.AddParameter("@UserKey", _userKey)
        d.AddParameter("@SetGroup", u.DBValue(setGroup))

        ' setGroup goes to the procedure, while the rightIDs filter is applied here in code.
        Dim dt As DataTable = d.ExecuteDataTable("sptRightsLoadAll")

        If rightIDs.Length > 0 Then
            For Each dr As DataRow In dt.Rows
                If rightIDs.IndexOf("|" & dr.Item("RightID") & "|") > -1 Then
                    ' A null Allowed counts as 0, so the right is stored as False rather than left
                    ' out.
                    right(dr.Item("RightID")) = u.DBBool(u.OverrideNull(dr.Item("Allowed"), 0L))
                End If
            Next
        Else
            For Each dr As DataRow In dt.Rows
                right(dr.Item("RightID")) = u.DBBool(u.OverrideNull(dr.Item("Allowed"), 0L))
            Next
        End If

        Return right
    End Function

    Public Function loadAllRights() As ASObject
        ' Passes "all" as setGroup, not as rightIDs, so no ID filter applies and every returned
        ' row is cached.
        Return loadRights("", "all")
    End Function

    ''' <summary>
    ''' IDs may be separated by commas or pipes.
    ''' </summary>
    Public Function hasRight(rights As String, Optional anyRight As Boolean = True) As Boolean
        If rights.Length = 0 Then
            ' assume if blank we want a user, not admin rights
            Return False
        End If

        rights = rights.Replace(",", "|")
        Dim rightList() As String = rights.Split("|"c)
        Dim res As Boolean = True

        For Each r As String In rightList
            ' And does not short-circuit, so getRight runs for each ID even when anyRight is
            ' False, and the ID is cached before the next line reads it. With anyRight, the first
            ' granted ID returns True. Otherwise every ID must be granted: "a|b" with b denied
            ' gives False.
            If getRight(r) And anyRight Then Return True
            If Not right(r) Then res = False
        Next

        Return res
    End Function

    Public Function getRight(rightID As String) As Boolean
        ' A cached answer, even False, skips the database.
        If right.ContainsKey(rightID) Then Return right(rightID)

        d.RemoveParameters()
        d.AddParameter("@UserKey", _userKey)
        d.AddParameter("@RightID", u.DBValue(rightID))
        ' The procedure's return value, read through DBBool, is the answer and is cached for later
        ' calls.
        d.ExecNonQuery("sptRightAssignedGet")
        right(rightID) = u.DBBool(d.ReturnValue)
        Return right(rightID)
    End Function

    Public Function hasCustomization(modName As String) As Boolean
        Dim f As New Functions
        ' A fetch happens only while the cache is empty, so an empty preference is fetched again
        ' on every call.
        If mods.Length = 0 Then mods = f.GetPreference(_companyKey, "Customizations")
        modName = modName.ToLower
        mods = mods.ToLower
        ' The match is a case-insensitive substring test, so "print" is found in "reprint".
        If mods.IndexOf(modName) > -1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub GetUserRow(ByVal userKey As Long)
        ' Uses its own DAL, so it leaves the parameters on the shared d untouched.
        Dim objData As New DAL

        objData.AddParameter("@UserKey", SqlDbType.Int, userKey)
        ' user is assigned even when nothing is found, but asUser keeps its previous value unless
        ' Populated is set.
        user = objData.ExecuteDataRow("sptUserGet")

        If objData.Populated Then asUser = u.getASObjectFromDataRow(user)
    End Sub

    Public ReadOnly Property FullName As String
        Get
            Return u.OverrideNull(asUser("UserName"))
        End Get
    End Property

    Public ReadOnly Property Email As String
        Get
            Return u.OverrideNull(asUser("Email"))
        End Get
    End Property

    Public ReadOnly Property Admin As Boolean
        Get
            Return u.DBBool(asUser("Administrator"))
        End Get
    End Property

    Public ReadOnly Property ClientLogin As Boolean
        Get
            Return u.DBBool(asUser("ClientVendorLogin"))
        End Get
    End Property

    Public ReadOnly Property userASObject As ASObject
        Get
            Return asUser
        End Get
    End Property

    Public ReadOnly Property Pref As DataRow
        Get
            ' Loaded lazily from the instance company key. A later loadPreferences call with
            ' another key replaces this cached row.
            If _prefs Is Nothing Then loadPreferences(_companyKey)
            Return _prefs
        End Get
    End Property

    Public Function loadPreferences(companyKey As Long, Optional preferences As String = "") As ASObject
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, companyKey)
        ' Every call refreshes _prefs, which Pref and Culture also read.
        _prefs = d.ExecuteDataRow("sptPreferenceGetWJ")

        Dim ASO As New ASObject
        ' caller only wants specific preferences
        If preferences.Length > 0 Then
            ' Names are not trimmed, so "A, B" looks for " B" and skips it. Names that aren't
            ' columns are skipped silently.
            Dim prefList As New ArrayList(preferences.Split(","c))
            For Each p As String In prefList
                If _prefs.Table.Columns.Contains(p) Then ASO(p) = _prefs(p)
            Next
        End If

        Return ASO
    End Function

    Public Function loadCompanyCount(companyKey As Long, currentUserKey As Long, Optional countIDs As String = "") As ASObject
        Dim ASO As New ASObject

        If countIDs.Length > 0 Then
            ' Each ID costs one procedure call and becomes a 0/1 flag rather than the count
            ' itself: SelectedCount 5 gives 1, and 0 gives 0.
            Dim idList As New ArrayList(countIDs.Split(","c))
            For Each p As String In idList
                d.RemoveParameters()
                d.AddParameter("@List", p)
                d.AddParameter("@CompanyKey", companyKey)
                d.AddParameter("@UserKey", currentUserKey)

                Dim dr As DataRow = d.ExecuteDataRow("spInitCountLoad")
                If u.OverrideBlank(dr("SelectedCount"), 0L, "") > 0 Then
                    ASO(p) = 1
                Else
                    ASO(p) = 0
                End If
            Next
        End If

        Return ASO
    End Function

    Public ReadOnly Property Culture As Integer
        Get
            ' The user's Culture wins. Without a user row the company preference is used, with
            ' 1033 passed as the null default in both cases.
            If Not IsNothing(user) Then
                Return u.OverrideNull(user("Culture"), 1033L)
            Else
                Return u.OverrideNull(Pref("Culture"), 1033L)
            End If
        End Get
    End Property

    Public ReadOnly Property shortDayMonthFormat As String
        Get
            ' set the day/month per the global culture
            If u.ci(Culture).ToString = "en-AU" Then
                ' en-AU always gets day-first, before the MonthDayPattern test.
                Return "d" & u.ci(Culture).DateTimeFormat.DateSeparator & "M"
            Else
                ' Otherwise the order follows the culture's month-day pattern, joined by the
                ' culture's own date separator: en-US "MMMM d" gives "M/d", and en-GB "d MMMM"
                ' gives "d/M".
                If u.ci(Culture).DateTimeFormat.MonthDayPattern.StartsWith("M") Then
                    Return "M" & u.ci(Culture).DateTimeFormat.DateSeparator & "d"
                Else
                    Return "d" & u.ci(Culture).DateTimeFormat.DateSeparator & "M"
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property TimeZoneIndex As Long
        Get
            ' fall thru if user is -1 to use the system setting
            If _userKey > 0 AndAlso user IsNot Nothing Then
                ' A user's null TimeZone falls back to the SystemTimeZoneIndex app setting, and a
                ' blank setting falls back to 35. A userKey of 0 or below, or no user row, goes
                ' straight to the setting.
                Return u.OverrideNull(user("TimeZone"), u.OverrideBlank(u.GetAppSetting("SystemTimeZoneIndex"), 35L, ""))
            Else
                Return u.OverrideBlank(u.GetAppSetting("SystemTimeZoneIndex"), 35L, "")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Fills data("init") with session, prefs, rights and counts entries. Each is an empty ASObject
    ''' when its argument is empty, so all four keys are always present.
    ''' </summary>
    Public Sub packageSetup(ByVal data As ASObject, Optional ByVal sessionIDs As String = "", Optional ByVal rights As String = "", _
                            Optional ByVal pref As String = "", Optional ByVal settingsGroups As String = "", Optional companyCounts As String = "")
        Dim ASO As New ASObject

        If data Is Nothing Then data = New ASObject

        ' get any session values
        Dim oAppSession As AppSession = Nothing
        If sessionIDs.Length > 0 Then
            oAppSession = New AppSession(CStr(_userKey))
            ASO("session") = oAppSession.getValues(sessionIDs, "")
        Else
            ASO("session") = New ASObject
        End If

        ' get any 'settings' tables--module level configurations
        If settingsGroups.Length > 0 Then
            ' Reuses the session object from the block above when one exists. The settings are
            ' combined into the session entry, which that block always sets, so this step must
            ' come after it.
            If oAppSession Is Nothing Then oAppSession = New AppSession(CStr(_userKey))
            u.mergeASObjects(oAppSession.getSettings(_userKey, settingsGroups), ASO("session"))
        End If

        ' get company prefs and rights for top nav file ; use owner company for prefs for admin fxns if available
        Dim lCompanyKey As Long = _companyKey
        ' With a user row, prefs and counts use its OwnerCompanyKey, then its CompanyKey, then 0,
        ' instead of the instance company key.
        If user IsNot Nothing Then lCompanyKey = u.OverrideNull(user("OwnerCompanyKey"), u.OverrideNull(user("CompanyKey"), 0L))
        If pref.Length > 0 Then ASO("prefs") = loadPreferences(companyKey:=lCompanyKey, preferences:=pref) Else ASO("prefs") = New ASObject
        ' The requested rights also stay in the right cache for later hasRight calls.
        If rights.Length > 0 Then ASO("rights") = loadRights(rights) Else ASO("rights") = New ASObject
        If companyCounts.Length > 0 Then ASO("counts") = loadCompanyCount(companyKey:=lCompanyKey, currentUserKey:=_userKey, countIDs:=companyCounts) Else ASO("counts") = New ASObject

        data("init") = ASO
    End Sub

    Public Function getGroupSettings(groupID As String) As ASObject
        Dim oAppSession As New AppSession(CStr(_userKey))
        Return oAppSession.getSettings(_userKey, groupID)
    End Function

    Public Function getSettings(sessionIDs As String, Optional groupID As String = "") As ASObject
        Dim oAppSession As New AppSession(CStr(_userKey))
        Return oAppSession.getValues(sessionIDs, groupID)
    End Function


    ' integrates a bunch of checks to group accesses in a single call
    Public Function checkAccess(companyKey As Long, Optional entity As String = "", Optional entityKey As Long = 0, Optional rightList As String = "", Optional anyRight As Boolean = True,
                                Optional allowGuest As Boolean = False, Optional allowClient As Boolean = False) As Boolean
        ' Rights are checked first, so a failed right returns False without calling spCheckAccess.
        If rightList.Length > 0 Then
            If Not hasRight(rightList, anyRight) Then Return False
        End If
        ' The entity check runs only with a name and a positive key. When neither rights nor an
        ' entity are given, the method returns True.
        If entity.Length > 0 And entityKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("UserKey", _userKey)
            d.AddParameter("CompanyKey", companyKey)
            d.AddParameter("Entity", entity)
            d.AddParameter("EntityKey", entityKey)
            d.AddParameter("Guest", u.DBBoolValue(allowGuest))
            d.AddParameter("ClientVendorLogin", u.DBBoolValue(allowClient))
            d.ExecNonQuery("spCheckAccess")
            ' Only a return value of exactly 1 grants access.
            If d.ReturnValue <> 1 Then Return False
        End If

        Return True
    End Function
End Class

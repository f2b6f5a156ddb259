Imports System.Web
Imports com.TheSilentGroup.Fluorine

Namespace CommonFunctions
Partial Public Class Lookup
    Inherits RemoteObjectHandler

    Public Function team(ByVal request As ASObject) As ASObject

        ' set response details from request
        If Not Me.initRequest(request, True) Then Return Me.response


        ' get passed in parms (in the setRequest)
        Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False)
        ' A glCompanyKey of 0 leaves the GL company filter off, so teams from every GL company the
        ' user can reach are listed.
        Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), 0)
        Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")

        ' build sql
        If restrictToGLCompany() Then

            ' In the restricted path a team is listed only if it has tTeam access rows for a GL
            ' company the user can access. DISTINCT removes the duplicates that arise when a team
            ' is reachable through more than one such GL company.
            sql = "SELECT distinct t.TeamKey, t.TeamName " _
                & "FROM tTeam t (nolock)  " _
                & "INNER JOIN tGLCompanyAccess glca (nolock) on t.TeamKey = glca.EntityKey AND glca.Entity = 'tTeam'  " _
                & "INNER JOIN tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey " _
                & "WHERE t.CompanyKey = " & companyKey _
                & " AND uglca.UserKey = " & userKey

            If glCompanyKey > 0 Then
                sql += " AND glca.GLCompanyKey = " & glCompanyKey
            End If

            If activeOnly Then
                sql += " AND t.Active = 1"
            End If

            ' Unlike the media lookups, the name filter is added without checking whether any
            ' search text was given.
            If Me.validateInput Then
                sql += " AND UPPER(t.TeamName) = '" & dbSafeUpperValue & "'"
            Else
                sql += " AND UPPER(t.TeamName) LIKE '%" & dbSafeUpperValue & "%'"
            End If

            sql += " Order By t.TeamName"

            Me.execQuery()


        Else
            ' The unrestricted path applies the same active and name filters but ignores GL
            ' company access and glCompanyKey.
            sql = "SELECT t.TeamKey, t.TeamName " _
                & "FROM tTeam t (nolock) " _
                & "WHERE t.CompanyKey = " & companyKey

            If activeOnly Then
                sql += " AND t.Active = 1"
            End If

            If Me.validateInput Then
                sql += " AND UPPER(t.TeamName) = '" & dbSafeUpperValue & "'"
            Else
                sql += " AND UPPER(t.TeamName) LIKE '%" & dbSafeUpperValue & "%'"
            End If

            sql += " Order By t.TeamName"

            Me.execQuery()
        End If

        ' return response
        Return Me.setResponse()
    End Function

    Public Function timelineSegment(ByVal request As ASObject) As ASObject

        ' set response details from request
        If Not Me.initRequest(request, True) Then Return Me.response

        ' build sql
        sql = "SELECT 0 AS TimelineSegmentKey, ' ' AS SegmentName UNION ALL " _
        & "SELECT TimelineSegmentKey, SegmentName " _
        & "FROM tTimelineSegment (nolock) " _
        & "WHERE CompanyKey = " & companyKey

        ' ORDER BY applies to the whole UNION ALL, so the placeholder row with key 0 and a
        ' one-space name is sorted by name together with the real segments.
        sql += " Order By SegmentName"
        Me.execQuery()

        ' return response
        Return Me.setResponse()
    End Function

    Public Function glAccount(ByVal request As ASObject) As ASObject

        ' set response details from request
        If Not Me.initRequest(request, True) Then Return Me.response

        ' get passed in parms (in the setRequest)
        Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), True)
        ' Unlike most lookups here, activeOnly defaults to True, so inactive accounts are hidden
        ' unless the caller asks for them.
        Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), 0)
        Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")
        Dim accountNumber As String = u.OverrideBlank(parms("AccountNumber"), "")
        Dim accountType As Integer = u.OverrideBlank(parms("accountType"), 0)
        Dim accountGroup As Integer = u.OverrideBlank(parms("accountGroup"), 0)
        Dim filterJournalEntries As Boolean = u.OverrideBlank(parms("filterJournalEntries"), False)
        Dim includeRollup As Integer = u.OverrideBlank(parms("includeRollup"), 1)

        ' figure out minAccountTypes and maxAccountType for an
        ' account group.
        Dim minAccountTypes As Short = 0
        Dim maxAccountTypes As Short = 0
        ' Each account group maps to an inclusive AccountType range; for example, group 5 gives 20
        ' to 22 and group 9 gives 10 to 14. Group 1 and any unknown group leave both bounds at 0,
        ' which adds no type filter.
        Select Case accountGroup
            Case 1
                minAccountTypes = 0
                maxAccountTypes = 0
            Case 2
                minAccountTypes = 10
                maxAccountTypes = 10
            Case 3
                minAccountTypes = 11
                maxAccountTypes = 11
            Case 4
                minAccountTypes = 20
                maxAccountTypes = 20
            Case 5
                minAccountTypes = 20
                maxAccountTypes = 22
            Case 6
                minAccountTypes = 30
                maxAccountTypes = 32
            Case 7
                minAccountTypes = 40
                maxAccountTypes = 41
            Case 8
                minAccountTypes = 50
                maxAccountTypes = 52
            Case 9
                minAccountTypes = 10
                maxAccountTypes = 14
        End Select

        ' A positive accountType overrides the group; for example, accountType 11 with group 9
        ' narrows the range from 10–14 to 11–11.
        If accountType > 0 Then
            minAccountTypes = accountType
            maxAccountTypes = accountType
        End If

        ' build sql
        sql = "SELECT gla.GLAccountKey, gla.AccountNumber, ISNULL(gla.AccountName, '') AS AccountName, MultiCompanyPayments, " & _
              "NextCheckNumber, DefaultCheckFormatKey, FIName, BankAccountNumber, BankRoutingNumber, cf.FormatName " & vbCrLf

        ' Only income types 40 and 41 get a formatted label, for example '4000-Sales'; other
        ' accounts get an empty string.
        sql += ", CASE " & _
               " When gla.AccountType in (40, 41) then gla.AccountNumber + '-' + ISNULL(gla.AccountName, '') " & _
               " ELSE '' END as FormattedSalesAccount " & vbCrLf

         ' Selectable is 1 only when Rollup is exactly 0, so a NULL Rollup reports as not
         ' selectable. The includeRollup filter below, however, treats a NULL Rollup as 0.
         sql += " ,Case gla.AccountType" & vbCrLf _
             & " When 10 then 'Bank'" & vbCrLf _
             & " When 11 then 'Accounts Receivable'" & vbCrLf _
             & " When 12 then 'Current Asset'" & vbCrLf _
             & " When 13 then 'Fixed Asset'" & vbCrLf _
             & " When 14 then 'Other Asset'" & vbCrLf _
             & " When 20 then 'Accounts Payable'" & vbCrLf _
             & " When 21 then 'Current Liability'" & vbCrLf _
             & " When 22 then 'Long Term Liability'" & vbCrLf _
             & " When 23 then 'Credit Card'" & vbCrLf _
             & " When 30 then 'Equity Does Not Close'" & vbCrLf _
             & " When 31 then 'Equity Closes'" & vbCrLf _
             & " When 32 then 'Retained Earnings'" & vbCrLf _
             & " When 40 then 'Income'" & vbCrLf _
             & " When 41 then 'Other Income'" & vbCrLf _
             & " When 50 then 'COGS'" & vbCrLf _
             & " When 51 then 'Expenses'" & vbCrLf _
             & " When 52 then 'Other Expenses'" & vbCrLf _
             & " end as AccountTypeName," & vbCrLf _
             & " gla.DisplayLevel," & vbCrLf _
             & " gla.CurrencyID," & vbCrLf _
             & " CASE gla.Rollup WHEN 0 THEN 1 ELSE 0 END AS Selectable," & vbCrLf _
             & " gla.PAINEnabled," & vbCrLf _
             & " gla.BIC," & vbCrLf _
             & " gla.IBAN," & vbCrLf _
             & " gla.CountryCode, " & vbCrLf _
             & " gla.ACHEnabled, " & vbCrLf _
             & " gla.ACHID" & vbCrLf


        sql += " FROM tGLAccount gla (nolock)" & vbCrLf _
             & " LEFT OUTER JOIN tCheckFormat cf (nolock) ON cf.CheckFormatKey = gla.DefaultCheckFormatKey" & vbCrLf _
             & " WHERE gla.CompanyKey = " & companyKey & vbCrLf
        If activeOnly Then sql += " and gla.Active = 1 " & vbCrLf
        If filterJournalEntries Then sql += " and isnull(gla.NoJournalEntries, 0) = 0 " & vbCrLf
        ' Each bound is added only when it is above 0, so the range from the Select Case or
        ' accountType becomes one or two comparisons.
        If minAccountTypes > 0 Then sql += " and gla.AccountType >= " & minAccountTypes & vbCrLf
        If maxAccountTypes > 0 Then sql += " and gla.AccountType <= " & maxAccountTypes & vbCrLf
        If includeRollup = 0 Then sql += " and isnull(gla.Rollup, 0)  = 0 " & vbCrLf

        ' The account number must start with the search text, while the name may contain it
        ' anywhere. For example, '12' matches account 1200 but not 3120 unless its name contains
        ' '12'.
        sql += " and ( "
        sql += " UPPER(gla.AccountNumber) like '" & dbSafeUpperValue & "%' " & vbCrLf
        sql += "  Or "
        sql += " UPPER(gla.AccountName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
        sql += " ) " & vbCrLf

        ' In 'reports' mode the list is only ordered. Any other mode first adds a GL company
        ' access condition.
        Select Case searchMode
            Case "reports"
                sql += " ORDER BY gla.DisplayOrder " & vbCrLf

            Case Else
                ' An account passes if it is not restricted to GL companies, or if it has
                ' tGLAccount access rows for a GL company the current user can access.
                sql += " And   (isnull(gla.RestrictToGLCompany, 0) = 0" & vbCrLf _
                     & "         Or" & vbCrLf _
                     & "        gla.GLAccountKey in (" & vbCrLf _
                     & "              select glca.EntityKey " & vbCrLf _
                     & "              from tGLCompanyAccess glca (nolock) " & vbCrLf _
                     & "                   inner join tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey " & vbCrLf _
                     & "              where glca.Entity = 'tGLAccount' " & vbCrLf _
                     & "              and  uglca.UserKey = " & userKey & vbCrLf

                ' A positive glCompanyKey narrows the access subquery to that one GL company, so
                ' restricted accounts of other GL companies are dropped.
                If glCompanyKey > 0 Then sql += "          and glca.GLCompanyKey = " & glCompanyKey & vbCrLf
                sql += "              ) " & vbCrLf _
                     & "        ) " & vbCrLf
                sql += " ORDER BY gla.DisplayOrder " & vbCrLf
        End Select

        Me.execQuery()

        ' return response
        Return Me.setResponse()

    End Function

    ''' <summary>
    ''' Builds an IN clause on the c alias from the given keys. For example, keys 5 and 9 give
    ''' 'c.CompanyKey IN (0, 5, 9)'. The leading 0 keeps the list valid when al is empty, giving 'IN
    ''' (0)', and each element must convert to Long.
    ''' </summary>
    Private Function restrictCompanyMediaVendors(ByVal al As ArrayList) As String

        Dim criteria As String = "c.CompanyKey IN (0"
        For Each key As Long In al
            criteria += ", " + key.ToString()
        Next
        criteria += ")"
        Return criteria
    End Function

End Class
End Namespace

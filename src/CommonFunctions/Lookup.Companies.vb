Imports com.TheSilentGroup.Fluorine

Namespace CommonFunctions
    Partial Public Class Lookup
        Inherits RemoteObjectHandler

        ''' <summary>
        ''' Returns the billable clients (BillableClient = 1) of companyKey, built in one of three
        ''' query shapes. With restrictToGLCompany on, "reports" mode joins the user's ledger
        ''' company access, so only clients in a ledger company the user may use come back; any
        ''' other searchMode joins only tGLCompanyAccess. With it off, no ledger company joins are
        ''' made, and glCompanyKey and searchMode are ignored.
        ''' </summary>
        Public Function client(ByVal request As ASObject) As ASObject
            If Not initRequest(request) Then Return response

            Dim parentCompaniesOnly As Boolean = u.OverrideBlank(parms("parentCompaniesOnly"), False, "")
            Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), True, "")
            Dim parentClientKey As Long = u.OverrideBlank(parms("parentClientKey"), 0L, "")
            ' 0, the default, means no ledger company filter; only keys above 0 add one.
            Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), 0L, "")
            ' searchMode defaults to "reports"; any other value, such as "transactions", takes the
            ' second restricted shape.
            Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")
            Dim restrictSearchToLabelField As Boolean = u.OverrideBlank(parms("restrictSearchToLabelField"), False, "")
            Dim setIDField As String = u.OverrideBlank(parms("setIDField"), "Name")

            If restrictToGLCompany() Then
                If searchMode = "reports" Then
                    ' DISTINCT is needed because a client linked to several of the user's ledger
                    ' companies would otherwise come back once per joined pair. The address shown
                    ' is the billing address, or the default address when there is none.
                    sql = "SELECT distinct c.CompanyKey, c.CompanyName, c.CustomerID as ClientID, ParentCompany," &
                        "     ISNULL(c.BillingAddressKey, c.DefaultAddressKey) as AddressKey, a.AddressName," &
                        "     c.LayoutKey, l.LayoutName, u.UserKey as PrimaryContactKey, u.UserFullName as PrimaryContactName " &
                        " FROM tCompany c (nolock)" &
                        " INNER JOIN tGLCompanyAccess glca (nolock) on c.CompanyKey = glca.EntityKey AND glca.Entity = 'tCompany' " &
                        " INNER JOIN tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey" &
                        " LEFT JOIN tAddress a on ISNULL(c.BillingAddressKey, c.DefaultAddressKey) = a.AddressKey" &
                        " LEFT JOIN vUserName u on c.PrimaryContact = u.UserKey" &
                        " LEFT JOIN tLayout l on c.LayoutKey = l.LayoutKey" &
                        " WHERE c.OwnerCompanyKey = " & companyKey &
                        " AND c.BillableClient = 1" &
                        " AND uglca.UserKey = " & userKey
                    ' Narrows the result to one ledger company. That company must also be one the
                    ' user can access, since the access join and the UserKey test still apply.
                    If glCompanyKey > 0 Then sql &= " AND glca.GLCompanyKey = " & glCompanyKey
                    If parentCompaniesOnly = True Then sql &= " AND c.ParentCompany = 1"
                    If activeOnly = True Then sql &= " AND c.Active = 1"
                    If parentClientKey > 0 Then sql &= " AND c.ParentCompanyKey = " & parentClientKey
                    ' validateInput asks for an exact match; otherwise this is a substring search.
                    ' No empty check is made: an empty value in validate mode matches only blank
                    ' IDs or names, and in search mode LIKE '%%' matches every client whose
                    ' compared column is not null.
                    If validateInput = True Then
                        If restrictSearchToLabelField = True Then
                            ' A setIDField of "ID" compares CustomerID; any other value, including
                            ' the default "Name", compares CompanyName.
                            sql &= " AND UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") = '" & dbSafeUpperValue & "'"
                        Else
                            sql &= " AND (UPPER(c.CustomerID) = '" & dbSafeUpperValue & "'" &
                               " OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "')"
                        End If
                    Else
                        If restrictSearchToLabelField = True Then
                            sql &= " AND UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") LIKE '%" & dbSafeUpperValue & "%'"
                        Else
                            sql &= " AND (UPPER(c.CustomerID) LIKE '%" & dbSafeUpperValue & "%'" &
                               " OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')"
                        End If
                    End If
                    sql &= " ORDER BY c.CustomerID, c.CompanyName"
                Else
                    ' Non-report modes skip the user access join and the UserKey test. Every
                    ' client mapped to any ledger company qualifies, and a client with no tCompany
                    ' access row is still dropped by the inner join.
                    sql = "SELECT distinct c.CompanyKey, c.CompanyName, c.CustomerID as ClientID, ParentCompany," &
                        "     ISNULL(c.BillingAddressKey, c.DefaultAddressKey) as AddressKey, a.AddressName," &
                        "     c.LayoutKey, l.LayoutName, u.UserKey as PrimaryContactKey, u.UserFullName as PrimaryContactName " &
                        " FROM tCompany c (nolock)" &
                        " INNER JOIN tGLCompanyAccess glca (nolock) on c.CompanyKey = glca.EntityKey AND glca.Entity = 'tCompany' " &
                        " LEFT JOIN tAddress a on ISNULL(c.BillingAddressKey, c.DefaultAddressKey) = a.AddressKey" &
                        " LEFT JOIN vUserName u on c.PrimaryContact = u.UserKey" &
                        " LEFT JOIN tLayout l on c.LayoutKey = l.LayoutKey" &
                        " WHERE c.OwnerCompanyKey = " & companyKey &
                        " AND c.BillableClient = 1"
                    ' Here the key is the only ledger company narrowing; with 0, every mapped
                    ' client stays.
                    If glCompanyKey > 0 Then sql &= " AND glca.GLCompanyKey = " & glCompanyKey
                    If parentCompaniesOnly = True Then sql &= " AND c.ParentCompany = 1"
                    If activeOnly = True Then sql &= " AND c.Active = 1"
                    If parentClientKey > 0 Then sql &= " AND c.ParentCompanyKey = " & parentClientKey
                    If validateInput = True Then
                        If restrictSearchToLabelField = True Then
                            sql &= " AND UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") = '" & dbSafeUpperValue & "'"
                        Else
                            sql &= " AND (UPPER(c.CustomerID) = '" & dbSafeUpperValue & "'" &
                               " OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "')"
                        End If
                    Else
                        If restrictSearchToLabelField = True Then
                            sql &= " AND UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") LIKE '%" & dbSafeUpperValue & "%'"
                        Else
                            sql &= " AND (UPPER(c.CustomerID) LIKE '%" & dbSafeUpperValue & "%'" &
                               " OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')"
                        End If
                    End If
                    sql &= " ORDER BY c.CustomerID, c.CompanyName"
                End If
            Else
                ' Without the ledger company restriction the query has no access joins, so every
                ' billable client of the owner company can match.
                sql = "SELECT c.CompanyKey, c.CompanyName, c.CustomerID as ClientID, c.ParentCompany," &
                    "     ISNULL(c.BillingAddressKey, c.DefaultAddressKey) as AddressKey, a.AddressName," &
                    "     c.LayoutKey, l.LayoutName, u.UserKey as PrimaryContactKey, u.UserFullName as PrimaryContactName " &
                    " FROM tCompany c (nolock)" &
                    " LEFT JOIN tAddress a on ISNULL(c.BillingAddressKey, c.DefaultAddressKey) = a.AddressKey" &
                    " LEFT JOIN vUserName u on c.PrimaryContact = u.UserKey" &
                    " LEFT JOIN tLayout l on c.LayoutKey = l.LayoutKey" &
                    " WHERE c.OwnerCompanyKey = " & companyKey &
                    " AND c.BillableClient = 1"
                ' These optional filters are the same in all three shapes; only the ledger company
                ' joins differ.
                If parentCompaniesOnly = True Then sql &= " AND c.ParentCompany = 1"
                If activeOnly = True Then sql &= " AND c.Active = 1"
                If parentClientKey > 0 Then sql &= " AND c.ParentCompanyKey = " & parentClientKey
                If validateInput = True Then
                    If restrictSearchToLabelField = True Then
                        sql &= " AND UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") = '" & dbSafeUpperValue & "'"
                    Else
                        sql &= " AND (UPPER(c.CustomerID) = '" & dbSafeUpperValue & "'" &
                           " OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "')"
                    End If
                Else
                    If restrictSearchToLabelField = True Then
                        sql &= " AND UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") LIKE '%" & dbSafeUpperValue & "%'"
                    Else
                        sql &= " AND (UPPER(c.CustomerID) LIKE '%" & dbSafeUpperValue & "%'" &
                           " OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')"
                    End If
                End If
                ' Unlike company, client orders both modes, by ClientID and then name.
                sql &= " ORDER BY c.CustomerID, c.CompanyName"
            End If
            ' Every branch leaves a complete statement in sql before this call.
            execQuery()

            Return setResponse()
        End Function


        ''' <summary>
        ''' Returns companies owned by companyKey, of any kind, narrowed by contact owner, CM
        ''' folders, parent, active flag and name. With restrictToGLCompany on, only companies in a
        ''' ledger company the user may access are returned, with DISTINCT removing the duplicates
        ''' the access joins produce.
        ''' </summary>
        Public Function company(ByVal request As ASObject) As ASObject
            If Not initRequest(request) Then Return response

            ' Compared with 0 below. VB converts False to 0, so without this right and with no
            ' parentCompanyKey, only companies the user owns as contact owner, or with no contact
            ' owner, are listed.
            Dim viewOtherCompaniesRight As Boolean = u.OverrideBlank(parms("viewOtherCompaniesRight"), False, "")
            Dim useCompanyFolders As Boolean = u.OverrideBlank(parms("useCompanyFolders"), False, "")
            Dim companyFolders As String = u.OverrideBlank(parms("companyFolders"))
            Dim parentCompaniesOnly As Boolean = u.OverrideBlank(parms("parentCompaniesOnly"), False, "")
            Dim parentCompanyKey As Long = u.OverrideBlank(parms("parentCompanyKey"), 0L, "")
            Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

            ' companyFolders is spliced into an IN list, so it is rebuilt from the trimmed entries
            ' that parse as Long; all other entries are dropped. Example: " 12, x,7" becomes
            ' "12,7".
            If companyFolders IsNot Nothing Then
                Dim safeFolders As New List(Of String)
                For Each folder As String In companyFolders.Split(","c)
                    Dim folderKey As Long
                    If Long.TryParse(folder.Trim(), folderKey) Then safeFolders.Add(folderKey.ToString())
                Next
                companyFolders = String.Join(",", safeFolders)
            End If

            If restrictToGLCompany() Then
                sql = "Select distinct c.CompanyKey, c.CompanyName "
                sql &= " from tCompany c (nolock) "
                sql &= " inner join tGLCompanyAccess glca (nolock) on c.CompanyKey = glca.EntityKey AND glca.Entity = 'tCompany' "
                sql &= " inner join tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey"
                ' uglca is joined on GLCompanyKey alone; this UserKey test limits it to the
                ' current user's access rows.
                sql &= " Where c.OwnerCompanyKey = " & companyKey
                sql &= " and uglca.UserKey = " & userKey
                ' A parentCompanyKey above 0 lifts the contact owner limit, so a parent's whole
                ' family is listed.
                If viewOtherCompaniesRight = 0 And parentCompanyKey = 0 Then
                    sql &= " and (c.ContactOwnerKey = " & userKey & " OR c.ContactOwnerKey is null)"
                End If
                If useCompanyFolders Then
                    ' When no folder key survives, only unfiled companies pass. An empty list
                    ' would leave "in ()", which SQL Server rejects.
                    If companyFolders.Length > 0 Then
                        sql &= " and (c.CMFolderKey is null OR c.CMFolderKey in (" & companyFolders & "))"
                    Else
                        sql &= " and c.CMFolderKey is null"
                    End If
                End If
                If parentCompanyKey > 0 Then
                    ' Keeps the parent itself as well as its children.
                    sql &= " and (c.ParentCompanyKey = " & parentCompanyKey & " OR CompanyKey = " & parentCompanyKey & ")"
                End If
                If parentCompaniesOnly = True Then
                    sql &= " and c.ParentCompany = 1"
                End If
                If activeOnly = True Then
                    sql &= " and c.Active = 1"
                End If
                ' Validate mode gets no ORDER BY; only the search branch sorts by name. An empty
                ' value matches blank names exactly in validate mode and any non-null name in
                ' search mode.
                If validateInput = True Then
                    sql &= " and UPPER(c.CompanyName) = '" & dbSafeUpperValue & "' "
                Else
                    sql &= " and UPPER(c.CompanyName) like '%" & dbSafeUpperValue & "%' "
                    sql &= " Order By c.CompanyName"
                End If
            Else
                ' The same filters without access joins, so no DISTINCT is used.
                sql = "Select CompanyKey, CompanyName from tCompany (nolock) Where OwnerCompanyKey = " & companyKey
                If viewOtherCompaniesRight = 0 And parentCompanyKey = 0 Then
                    sql &= " and (ContactOwnerKey = " & userKey & " OR ContactOwnerKey is null)"
                End If
                If useCompanyFolders Then
                    If companyFolders.Length > 0 Then
                        sql &= " and (CMFolderKey is null OR CMFolderKey in (" & companyFolders & "))"
                    Else
                        sql &= " and CMFolderKey is null"
                    End If
                End If
                If parentCompanyKey > 0 Then
                    sql &= " and (ParentCompanyKey = " & parentCompanyKey & " OR CompanyKey = " & parentCompanyKey & ")"
                End If
                If parentCompaniesOnly = True Then
                    sql &= " and ParentCompany = 1"
                End If
                If activeOnly = True Then
                    sql &= " and Active = 1"
                End If
                If validateInput = True Then
                    sql &= " and UPPER(CompanyName) = '" & dbSafeUpperValue & "' "
                Else
                    sql &= " and UPPER(CompanyName) like '%" & dbSafeUpperValue & "%' "
                    sql &= " Order By CompanyName"
                End If
            End If
            execQuery()

            Return setResponse()
        End Function

        ''' <summary>
        ''' Returns offices of companyKey with a FormattedName of OfficeName-OfficeID, or just
        ''' OfficeName when OfficeID is null or empty; "Boston" with ID "BOS" gives "Boston-BOS".
        ''' The ledger company branches follow client's pattern, but non-report mode filters on
        ''' glCompanyKey unconditionally.
        ''' </summary>
        Public Function office(ByVal request As ASObject) As ASObject
            If Not initRequest(request) Then Return response

            Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")
            Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
            ' Defaults to 0. Report mode treats 0 as no filter; non-report mode does not.
            Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), 0L, "")

            ' sql is reset and then appended to. The vbCrLf endings only break the text into lines
            ' and do not change the result.
            sql = ""

            If restrictToGLCompany() Then
                If searchMode = "reports" Then
                    sql &= "select distinct o.*," & vbCrLf
                    sql &= " CASE " & vbCrLf
                    sql &= " WHEN ISNULL(o.OfficeID, '') <> '' THEN ISNULL(o.OfficeName, '') + '-' + ISNULL(o.OfficeID, '') " & vbCrLf
                    sql &= " ELSE ISNULL(o.OfficeName, '')" & vbCrLf
                    sql &= " END AS FormattedName " & vbCrLf
                    sql &= " from tOffice o (nolock) " & vbCrLf
                    ' DISTINCT on o.* drops the duplicates an office in several ledger companies
                    ' gets from the two access joins.
                    sql &= " inner join tGLCompanyAccess glca (nolock) on o.OfficeKey = glca.EntityKey and glca.Entity = 'tOffice' " & vbCrLf
                    sql &= " inner join tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey " & vbCrLf
                    sql &= " Where o.CompanyKey = " & companyKey & vbCrLf
                    sql &= " and uglca.UserKey = " & userKey & vbCrLf
                    ' As in client's report mode, the key narrows the result to one ledger company
                    ' within the user's access.
                    If glCompanyKey > 0 Then sql &= " and glca.GLCompanyKey = " & glCompanyKey & vbCrLf
                    If activeOnly = True Then sql &= " AND o.Active = 1" & vbCrLf
                    ' Both ledger company branches skip the name filter on an empty value, so
                    ' every office matches there.
                    If dbSafeUpperValue.Length > 0 Then
                        If validateInput = True Then
                            sql &= " AND UPPER(o.OfficeName) = '" & dbSafeUpperValue & "' " & vbCrLf
                        Else
                            sql &= " AND UPPER(o.OfficeName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                        End If
                    End If
                    sql &= " order by o.OfficeID, o.OfficeName" & vbCrLf
                Else
                    sql &= "select distinct o.*," & vbCrLf
                    sql &= " CASE " & vbCrLf
                    sql &= " WHEN ISNULL(o.OfficeID, '') <> '' THEN ISNULL(o.OfficeName, '') + '-' + ISNULL(o.OfficeID, '') " & vbCrLf
                    sql &= " ELSE ISNULL(o.OfficeName, '')" & vbCrLf
                    sql &= " END AS FormattedName " & vbCrLf
                    sql &= " from tOffice o (nolock) " & vbCrLf
                    sql &= " inner join tGLCompanyAccess glca (nolock) on o.OfficeKey = glca.EntityKey and glca.Entity = 'tOffice' " & vbCrLf
                    sql &= " Where o.CompanyKey = " & companyKey & vbCrLf
                    ' Always applied: with the default 0, only offices whose access row has
                    ' GLCompanyKey 0 match, and no user access test is made.
                    sql &= " and glca.GLCompanyKey = " & glCompanyKey & vbCrLf
                    If activeOnly = True Then sql &= " AND o.Active = 1" & vbCrLf
                    If dbSafeUpperValue.Length > 0 Then
                        If validateInput = True Then
                            sql &= " AND UPPER(o.OfficeName) = '" & dbSafeUpperValue & "' " & vbCrLf
                        Else
                            sql &= " AND UPPER(o.OfficeName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                        End If
                    End If
                    sql &= " order by o.OfficeID, o.OfficeName" & vbCrLf
                End If
            Else
                sql &= "select *," & vbCrLf
                sql &= " CASE " & vbCrLf
                sql &= " WHEN ISNULL(OfficeID, '') <> '' THEN ISNULL(OfficeName, '') + '-' + ISNULL(OfficeID, '') " & vbCrLf
                sql &= " ELSE ISNULL(OfficeName, '')" & vbCrLf
                sql &= " END AS FormattedName " & vbCrLf
                sql &= " from tOffice (nolock) " & vbCrLf
                sql &= " Where CompanyKey = " & companyKey & vbCrLf
                If activeOnly = True Then sql &= " AND Active = 1" & vbCrLf
                ' This branch has no empty check. An empty value in validate mode matches only
                ' blank names, and in search mode LIKE '%%' drops offices whose OfficeName is
                ' null.
                If validateInput = True Then
                    sql &= " AND UPPER(OfficeName) = '" & dbSafeUpperValue & "' " & vbCrLf
                Else
                    sql &= " AND UPPER(OfficeName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                End If
                ' All three shapes sort by OfficeID first, so offices with a null or empty ID come
                ' ahead of the rest in SQL Server's ascending order.
                sql &= " order by OfficeID, OfficeName" & vbCrLf
            End If
            execQuery()

            Return setResponse()
        End Function

    End Class
End Namespace

Imports GALTEVIO.Framework.CommonFunctions
Namespace CommonFunctions

''' <summary>
''' This class defines the Lookup implementation for the api.
''' </summary>
Partial Public Class Lookup
	Inherits RemoteObjectHandler

#Region "Contact Lookup"

	''' <summary>
	''' Builds one SQL query from the request parameters and the search mode, runs it, and returns
	''' the packaged rows. Every mode scopes rows to the caller's companyKey in some way. Every mode
	''' except ccUsers also filters on the typed text in dbSafeUpperValue, matching exactly when
	''' validateInput is set and by substring otherwise.
	''' </summary>
	Public Function contact(ByVal request As com.TheSilentGroup.Fluorine.ASObject) As com.TheSilentGroup.Fluorine.ASObject

		' If initRequest rejects the request, response is returned as it stands and no query is
		' built or run.
		If Not initRequest(request) Then Return response

		'---Start of Customization---
		' Parameters from Flex Client to drive Query	( Not optional - but can be passed in as null if not implemented )
		'
		'  searchMode							: selects the search logic to use
		'  useContactFolders            : if true, CMFolderKey is checked in where clause, default false
		'  folders                      : list of one or more CMFolderKey values, 
		'                                  if present, then 'CMFolderKey in (folders) is added to where clause
		'  viewOtherContactsRight       : filters out contacts tied to other roles, default false
		'  requireCompany								: user contact with active user and no company when false, default false
		'  restictCompanyKey						: optional company filter
		'  activeOnly										: when true only active user or contact
		'  fullUsersOnly								: non employee access (not implemented)

		Dim searchMode As String = OverrideBlank(parms("searchMode"), "contacts")

		' Each flag falls back to its default when the client sends the parameter blank, so a
		' client that omits a parameter gets the behaviour described in the comment above.
		Dim useContactFolders As Boolean = OverrideBlank(parms("useContactFolders"), False, "")
		Dim folders As String = OverrideBlank(parms("folders"))
		If folders IsNot Nothing Then
			' Keeps only comma-separated items that parse as Long before they are spliced into an
			' IN list. For example, " 12, abc,7 " becomes "12,7". If nothing survives, the result
			' is an empty string, which the folder clauses below treat as "unfiled only".
			folders = String.Join(",", folders.Split(","c).Select(Function(item) item.Trim()).Where(Function(item) Long.TryParse(item, Nothing)))
		End If
		Dim viewOtherContactsRight As Boolean = OverrideBlank(parms("viewOtherContactsRight"), False, "")
		Dim requireCompany As Boolean = OverrideBlank(parms("requireCompany"), False, "")
		Dim restictCompanyKey As Long = OverrideBlank(parms("restictCompanyKey"), 0L, "")
		Dim activeOnly As Boolean = OverrideBlank(parms("activeOnly"), False, "")
		Dim fullUsersOnly As Boolean = OverrideBlank(parms("fullUsersOnly"), False, "")
		Dim projectKey As Long = OverrideBlank(parms("projectKey"), 0L, "")
		Dim taskKey As Long = OverrideBlank(parms("taskKey"), 0L, "")
		Dim glAccountKey As Long = OverrideBlank(parms("glAccountKey"), 0L, "")
		' The text is split on "|" with no limit. A blank value yields a single empty element,
		' which matches no right in the staff loop and so adds no clause.
		Dim securityRights As Array = Split(OverrideBlank(parms("securityRights"), ""), "|", -1, CompareMethod.Text)
		Dim includeParentCompany As Boolean = OverrideBlank(parms("includeParentCompany"), False, "")
		Dim includeSiblingCompanies As Boolean = OverrideBlank(parms("includeSiblingCompanies"), False, "")
		Dim includeOnlyWithUserID As Boolean = OverrideBlank(parms("includeOnlyWithUserID"), True, "")
		Dim includeDefaultService As Boolean = OverrideBlank(parms("includeDefaultService"), False, "")
		Dim includeEmployees As Boolean = OverrideBlank(parms("includeEmployees"), False, "")
		Dim prjAccessAny As Boolean = OverrideBlank(parms("prjAccessAny"), False, "")

		' Only the contacts mode assigns this row. It is used there just to find the parent
		' company.
		Dim thisCompany As DataRow

		' Each case starts sql with a plain assignment before appending, so clauses from one mode
		' never carry into another.
		Select Case searchMode
			' The inner DISTINCT subquery collects each user assigned to any project of this
			' company once. The join to vUserName therefore returns one row per user, even when
			' the user sits on several projects.
			Case "currentlyAssignedUsers"
				' Project team for purchase order
				sql = "select u.* " & vbCrLf
				sql &= "from (select distinct a.UserKey " & vbCrLf
				sql &= " from tAssignment a (nolock) inner join tProject p (nolock) on a.ProjectKey = p.ProjectKey " & vbCrLf
				sql &= "where  p.CompanyKey = " & companyKey & vbCrLf
				' Keeps only projects in GL companies the current user may access. A project with
				' no GL company counts as GL company 0.
				If restrictToGLCompany() Then
					sql &= "and isnull(p.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey = " & userKey & ")" & vbCrLf
				End If

				sql &= ") as assigned " & vbCrLf
				sql &= " inner join vUserName u (nolock) on assigned.UserKey = u.UserKey " & vbCrLf
				' Drops rows whose name is empty or a single character. The same guard appears in
				' most modes.
				sql &= " where LEN(ISNULL(u.UserName, '')) > 1 " & vbCrLf
				' Both sides are compared in upper case, so matching ignores case. Exact mode is
				' for confirming a typed value; like mode is for type-ahead.
				If validateInput Then
					sql &= "   AND UPPER(u.UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= "   AND UPPER(u.UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If
				If activeOnly Then
					sql &= "   AND u.Active = 1" & vbCrLf
				End If
				sql &= "   order by u.UserName " & vbCrLf

			Case "contacts"

				' Users and contacts in s AR/AP contact hierarchy, main base for structure
				Dim parentCompanyKey As Long = 0

				' The parent lookup only happens when parent or sibling companies are wanted.
				' Otherwise parentCompanyKey stays 0 and the company filter below falls through to
				' the single-company clause.
				If includeParentCompany Or includeSiblingCompanies Then

					thisCompany = getCompanyRow(restictCompanyKey)

					If Not thisCompany Is Nothing Then
						' A company with no parent gives 0, which the filter treats the same as
						' "no parent lookup".
						parentCompanyKey = OverrideNull(thisCompany("ParentCompanyKey"), 0L)
					End If

				End If


				sql = "Select * from vUserName (nolock) Where OwnerCompanyKey = " & companyKey & vbCrLf

				' With folders "12,7", contacts in those folders or in no folder pass. With an
				' empty list, only contacts in no folder pass.
				If useContactFolders Then
					If folders.Length > 0 Then
						sql &= " AND (CMFolderKey is null OR CMFolderKey in (" & folders & "))" & vbCrLf
					Else
						sql &= " AND CMFolderKey is null" & vbCrLf
					End If
				End If

				' Without the right to view others' contacts, only contacts owned by the calling
				' user are returned.
				If Not viewOtherContactsRight Then
					sql &= " AND OwnerKey = " & userKey & vbCrLf
				End If

				If validateInput Then
					sql &= " AND (UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
					sql &= "  OR  UPPER(CompanyName) = '" & dbSafeUpperValue & "' " & vbCrLf
					sql &= "  OR  UPPER(Email) = '" & dbSafeUpperValue & "') " & vbCrLf
				Else
					sql &= " AND (UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
					sql &= "  OR  UPPER(CompanyName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
					sql &= "  OR  UPPER(Email) like '%" & dbSafeUpperValue & "%') " & vbCrLf
				End If

				sql &= " AND LEN(ISNULL(UserName, '')) > 1" & vbCrLf

				' Example: restictCompanyKey 10 with parent 5 and siblings wanted gives CompanyKey
				' = 10 OR ParentCompanyKey = 5 OR CompanyKey = 5. That covers the company, its
				' parent, and every company under the same parent. When requireCompany is set, a
				' company clause is always added, even when the key is 0.
				If requireCompany Then
					If parentCompanyKey > 0 Then
						If includeSiblingCompanies Then
							sql &= "AND (CompanyKey = " & restictCompanyKey & " OR ParentCompanyKey = " & parentCompanyKey & " OR CompanyKey = " & parentCompanyKey & ")" & vbCrLf
						Else
							sql &= "AND (CompanyKey = " & restictCompanyKey & " OR CompanyKey = " & parentCompanyKey & ")" & vbCrLf
						End If
					Else
						sql &= " AND CompanyKey = " & restictCompanyKey & vbCrLf
					End If
				Else
					' When a company is not required, a key of 0 means no company filter at all.
					' In that case the parent key is ignored as well.
					If restictCompanyKey > 0 Then
						If parentCompanyKey > 0 Then
							If includeSiblingCompanies Then
								sql &= "AND (CompanyKey = " & restictCompanyKey & " OR ParentCompanyKey = " & parentCompanyKey & " OR CompanyKey = " & parentCompanyKey & ")" & vbCrLf
							Else
								sql &= "AND (CompanyKey = " & restictCompanyKey & " OR CompanyKey = " & parentCompanyKey & ")" & vbCrLf
							End If
						Else
							sql &= " AND CompanyKey = " & restictCompanyKey & vbCrLf
						End If
					End If
				End If

				If activeOnly Then
					sql &= " AND Active = 1" & vbCrLf
				End If

				'---Restrict Company For Multi GLCompany List (by UserKey)
				If restrictToGLCompany() Then
					sql &= " And UserKey in ( " & vbCrLf
					sql &= " select distinct contact.EntityKey " & vbCrLf
					sql &= " from            tGLCompanyAccess contact (nolock) " & vbCrLf
					sql &= " inner join      tUserGLCompanyAccess me (nolock) on contact.GLCompanyKey = me.GLCompanyKey " & vbCrLf
					sql &= " where           me.UserKey = " & userKey & vbCrLf
					sql &= " and             contact.Entity = 'tUser' " & vbCrLf
					sql &= " ) " & vbCrLf
				End If

				sql &= " Order By UserName" & vbCrLf

			' The four variants below all alias vUserName as v, which the shared filters after
			' them depend on. All four require a UserID, so only people with a login appear.
			Case "users"

				' Full users are this company's employees plus owned logins that are not client or
				' vendor logins.
				If fullUsersOnly Then

					If includeDefaultService Then

						' used for offline pc import in user setup dialog
						sql = "Select v.*, u.DefaultServiceKey as ServiceKey, s.Description from vUserName v (nolock) "
						' The service join is a left join, so users without a default service
						' still appear, with null ServiceKey and Description.
						sql &= "inner join tUser u (nolock) on v.UserKey = u.UserKey "
						sql &= "left join tService s (nolock) on u.DefaultServiceKey = s.ServiceKey "
						sql &= "Where (v.CompanyKey = " & companyKey & " Or ( v.OwnerCompanyKey = " & companyKey & "  AND v.ClientVendorLogin = 0)) " & vbCrLf
						sql &= " And v.UserID is not null" & vbCrLf

					Else

						' used in user eidting screen
						sql = "Select * from vUserName v (nolock) Where (v.CompanyKey = " & companyKey & " Or ( v.OwnerCompanyKey = " & companyKey & "  AND v.ClientVendorLogin = 0)) " & vbCrLf
						sql &= " And v.UserID is not null" & vbCrLf
					End If

				Else

					If includeDefaultService Then

						' used in time detail screen
						sql = "Select v.*, u.DefaultServiceKey as ServiceKey, s.Description from vUserName v (nolock) "
						sql &= "inner join tUser u (nolock) on v.UserKey = u.UserKey "
						sql &= "left join tService s (nolock) on u.DefaultServiceKey = s.ServiceKey "
						sql &= "Where v.CompanyKey = " & companyKey & vbCrLf
						sql &= " And v.UserID is not null" & vbCrLf

					Else

						sql = "Select * from vUserName v (nolock) WHERE v.CompanyKey = " & companyKey & vbCrLf
						sql &= " And v.UserID is not null" & vbCrLf

					End If

				End If

				If validateInput Then
					sql &= " And UPPER(v.UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(v.UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If
				sql &= " AND LEN(ISNULL(v.UserName, '')) > 1" & vbCrLf

				If activeOnly Then
					sql &= " AND v.Active = 1" & vbCrLf
				End If

				' Unlike the contacts mode, this checks the user's own GL company on the row. A
				' row with no GL company passes only if the caller has access to GL company 0.
				If restrictToGLCompany() Then
					sql &= " AND isnull(v.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") " & vbCrLf
				End If

				sql &= " Order By v.UserName"

			' Staff are the users whose CompanyKey is this company, meaning employees rather than
			' owned contacts.
			Case "staff"

				sql = "Select * from vUserName (nolock) Where CompanyKey = " & companyKey & vbCrLf

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If

				sql &= " AND LEN(ISNULL(UserName, '')) > 1" & vbCrLf

				If activeOnly Then
					sql &= " AND Active = 1" & vbCrLf
				End If

				If restrictToGLCompany() Then
					sql &= " AND isnull(GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") " & vbCrLf
				End If

				' Each recognised right adds its own AND subquery, so several rights narrow the
				' list cumulatively. Unrecognised names add nothing. The one handled right keeps
				' users whose security group has that right key assigned.
				For Each v As String In securityRights
					Select Case v
						Case "purch_approvecreditcardcharge"
							sql &= " AND UserKey IN (SELECT UserKey "
							sql &= "FROM tUser (NOLOCK) "
							sql &= "WHERE SecurityGroupKey IN (SELECT EntityKey "
							sql &= "FROM tRightAssigned (NOLOCK) "
							sql &= "WHERE EntityType = 'Security Group' AND RightKey = 60403))"

					End Select
				Next

				sql &= " Order By UserName"

			' The left join is limited to the given project. Employees always pass, while owned
			' contacts pass only when they have an assignment on that project. This mode adds no
			' GL company restriction.
			Case "projectTeam"

				' Project team for time and expense where not restricted by file m
				sql = "Select u.* " & vbCrLf
				sql &= " FROM vUserName u (nolock)" & vbCrLf
				sql &= " LEFT JOIN tAssignment a ON u.UserKey = a.UserKey AND a.ProjectKey = " & projectKey & vbCrLf
				sql &= " WHERE (u.CompanyKey = " & companyKey & vbCrLf
				sql &= " OR (a.AssignmentKey IS NOT NULL AND u.OwnerCompanyKey = " & companyKey & "))" & vbCrLf

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If

				sql &= " AND LEN(ISNULL(UserName, '')) > 1" & vbCrLf


				If activeOnly Then
					sql &= " AND Active = 1" & vbCrLf
				End If

				sql &= " Order By UserName"

			' The inner join to tCompany drops contacts with no company.
			Case "billingContacts"

				' Contacts at this company attached to this account, as bill to for purchase order
				sql = "Select u.* from vUserName u (nolock) " & vbCrLf
				sql &= " inner join tCompany c (nolock) on u.CompanyKey = c.CompanyKey " & vbCrLf
				sql &= " Where (u.OwnerCompanyKey = " & companyKey
				' includeEmployees widens both the owner test here and the company group below, so
				' employees are not filtered back out.
				If includeEmployees Then
					sql &= " or u.CompanyKey = " & companyKey & ")" & vbCrLf
				Else
					sql &= ")" & vbCrLf
				End If

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If

				sql &= " AND LEN(ISNULL(UserName, '')) > 1" & vbCrLf

				sql &= " AND " & vbCrLf
				sql &= " ( "
				sql &= "  u.CompanyKey = " & restictCompanyKey & vbCrLf
				' Resolves the restricted company to its parent, or to itself when it has none.
				' Example: company 10 under parent 5 matches company 10, every company whose
				' parent is 5, and company 5. A company 10 with no parent matches itself and its
				' own child companies.
				sql &= "   OR c.ParentCompanyKey = (Select ISNULL(ParentCompanyKey, CompanyKey) from tCompany (NOLOCK) Where CompanyKey = " & restictCompanyKey & ") " & vbCrLf
				sql &= "   OR c.CompanyKey = (Select ISNULL(ParentCompanyKey, CompanyKey) from tCompany (NOLOCK) Where CompanyKey = " & restictCompanyKey & ") " & vbCrLf
				If includeEmployees Then
					sql &= " or u.CompanyKey = " & companyKey & vbCrLf
				End If
				sql &= " ) " & vbCrLf

				If activeOnly Then
					sql &= " AND u.Active = 1" & vbCrLf
				End If

				If restrictToGLCompany() Then
					sql &= " And UserKey in ( " & vbCrLf
					sql &= " select distinct contact.EntityKey " & vbCrLf
					sql &= " from            tGLCompanyAccess contact (nolock) " & vbCrLf
					sql &= " inner join      tUserGLCompanyAccess me (nolock) on contact.GLCompanyKey = me.GLCompanyKey " & vbCrLf
					sql &= " where           me.UserKey = " & userKey & vbCrLf
					sql &= " and             contact.Entity = 'tUser' " & vbCrLf
					sql &= " ) " & vbCrLf
				End If

				sql &= " Order By UserName"

			' Three groups pass: this company's employees, owned non-client and non-vendor logins
			' with a UserID, and owned contacts at the restricted company.
			Case "companyContactsandStaff"

				sql = "Select * from vUserName (nolock) Where ( "
				sql &= " CompanyKey = " & companyKey
				sql &= " Or (OwnerCompanyKey = " & companyKey & " And ClientVendorLogin = 0 and UserID is not null)"

				sql &= " Or (OwnerCompanyKey = " & companyKey & " And CompanyKey = " & restictCompanyKey & ")"

				sql &= " )" & vbCrLf

				If useContactFolders Then
					If folders.Length > 0 Then
						sql &= " AND (CMFolderKey is null OR CMFolderKey in (" & folders & "))" & vbCrLf
					Else
						sql &= " AND CMFolderKey is null" & vbCrLf
					End If
				End If

				' Employees have no owner company and always pass. Owned contacts pass only when
				' the caller owns them.
				If Not viewOtherContactsRight Then
					sql &= " AND (OwnerCompanyKey is null OR (OwnerCompanyKey is not null and OwnerKey = " & userKey & ")) " & vbCrLf
				End If

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If

				sql &= " AND LEN(ISNULL(UserName, '')) > 1" & vbCrLf

				If activeOnly Then
					sql &= " AND Active = 1" & vbCrLf
				End If


				' Drops client and vendor logins, leaving employees and plain contacts.
				If fullUsersOnly Then
					sql &= " AND ClientVendorLogin = 0" & vbCrLf
				End If

				' A row passes if its own GL company is one the caller can access, or if it is
				' linked as a 'tUser' entity to such a GL company.
				If restrictToGLCompany() Then
					sql &= " AND (" & vbCrLf
					sql &= "        ( " & vbCrLf
					sql &= "       isnull(GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") " & vbCrLf
					sql &= "        ) " & vbCrLf
					sql &= "     OR " & vbCrLf
					sql &= "        ( " & vbCrLf
					sql &= "        UserKey in ( " & vbCrLf
					sql &= "           select distinct contact.EntityKey " & vbCrLf
					sql &= "           from            tGLCompanyAccess contact (nolock) " & vbCrLf
					sql &= "           inner join      tUserGLCompanyAccess me (nolock) on contact.GLCompanyKey = me.GLCompanyKey " & vbCrLf
					sql &= "           where           me.UserKey = " & userKey & vbCrLf
					sql &= "           and             contact.Entity = 'tUser' " & vbCrLf
					sql &= "           ) " & vbCrLf
					sql &= "        ) " & vbCrLf
					sql &= "    ) " & vbCrLf
				End If

				sql &= " Order By UserName"


			' VB names are case-insensitive, so Sql is the same variable as sql. This mode returns
			' every user tied to the GL account, with no search text or name-length filter.
			Case "ccUsers"
				Sql = "Select u.* " & vbCrLf
				Sql &= " From vUserName u (nolock) " & vbCrLf
				Sql &= " Inner  Join tGLAccountUser glau (nolock)on glau.UserKey = u.UserKey " & vbCrLf
				Sql &= " Inner  Join tGLAccount gla (nolock) on glau.GLAccountKey = gla.GLAccountKey " & vbCrLf
				Sql &= " where  gla.GLAccountKey = " & glAccountKey & " AND gla.CompanyKey = " & companyKey & vbCrLf

				If activeOnly Then
					Sql &= " AND u.Active = 1" & vbCrLf
				End If

				Sql &= " Order By u.UserName"

			Case "contractors"

				' An owner company identifies an owned contact. Without one, the row's own company
				' is used, so both this company's employees and its owned contacts qualify when
				' flagged as contractors.
				sql = "Select * from vUserName (nolock) Where ISNULL(OwnerCompanyKey, CompanyKey) = " & companyKey & vbCrLf

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If

				sql &= " AND Contractor = 1" & vbCrLf

				If restrictToGLCompany() Then
					sql &= " AND isnull(GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") " & vbCrLf
				End If

				sql &= " Order By UserName"

			' DISTINCT collapses users assigned to several tasks into one row. Only tasks on
			' projects that are not closed count.
			Case "taskUsers"
				sql = "SELECT DISTINCT u.* " & vbCrLf _
					& "FROM vUserName u (nolock) INNER JOIN tTaskUser tu (nolock) ON u.UserKey = tu.UserKey" & vbCrLf _
					& "INNER JOIN tTask t (nolock) ON tu.TaskKey = t.TaskKey" & vbCrLf _
					& "INNER JOIN tProject p (nolock) ON t.ProjectKey = p.ProjectKey" & vbCrLf _
					& "WHERE p.Closed = 0 AND LEN(ISNULL(UserName, '')) > 1 AND p.CompanyKey = " & companyKey & vbCrLf

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If

				If activeOnly Then
					sql &= "AND u.Active = 1" & vbCrLf
				End If
				If restrictToGLCompany() Then
					sql &= "AND ISNULL(u.GLCompanyKey, 0) IN (SELECT GLCompanyKey FROM tUserGLCompanyAccess (nolock) WHERE UserKey =" & userKey & ") " & vbCrLf
				End If
				sql &= "ORDER BY UserName"

			' Active users are always required here, whatever activeOnly says. Each row also gets
			' a constant Editable column of 1.
			Case "taskUserOnly"
				sql = "SELECT DISTINCT u.*, 1 AS Editable"
				sql &= " FROM vUserName u (nolock) "
				sql &= " INNER JOIN tTaskUser tu (nolock) ON u.UserKey = tu.UserKey"
				sql &= " WHERE u.Active = 1 AND tu.TaskKey = " & taskKey.ToString

				If validateInput Then
					sql &= " AND UPPER(UserName) = '" & dbSafeUpperValue & "' " & vbCrLf
				Else
					sql &= " AND UPPER(UserName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
				End If
				sql &= "ORDER BY UserName"

		End Select

		' execQuery runs whatever sql holds at this point, so every mode must finish building it
		' before this call. setResponse then packages the outcome for the client.
		execQuery()

		Return setResponse()

	End Function

#End Region

End Class
End Namespace

Imports System
Imports com.TheSilentGroup.Fluorine
Imports Microsoft.VisualBasic
Imports System.Data

Namespace CommonFunctions

	Partial Public Class Lookup
		Inherits RemoteObjectHandler


		''' <summary>
		''' Lists media positions of one PO kind for one item. When a company media is given, each
		''' row also carries the publication it is linked to. Rows are then ordered so linked
		''' positions come first.
		''' </summary>
		Public Function mediaPosition(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response

			Dim poKind As Integer = u.OverrideBlank(parms("poKind"), 1, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			Dim itemKey As Int64 = u.OverrideBlank(parms("itemKey"), 0, "")

			' A positive companyMediaKey switches on the publication columns, the join and the
			' ordering below.
			Dim companyMediaKey As Int64 = u.OverrideBlank(parms("companyMediaKey"), 0, "")
			Dim excludeList As String = ""
			Dim dr As DataRow

			sql = "SELECT tMediaPosition.MediaPositionKey, PositionID, PositionName, PositionShortName "
			If companyMediaKey > 0 Then
				' Positions linked to this company media show its publication. All others are
				' grouped under 'Other Positions'.
				sql += " ,ISNULL(vCompanyMediaPosition.Publication, 'Other Positions') AS Publication "
				' SortOrder is the publication followed by PositionID, with runs of z standing in
				' for missing parts so they sort after real text. For example, an unlinked
				' position "A1" gets the z run plus "A1". This column is returned to the caller;
				' the query's own ORDER BY does not use it.
				sql += " ,ISNULL(vCompanyMediaPosition.Publication, 'zzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzz') "
				sql += " + ISNULL(PositionID, 'zzzzzzzzzzzzzzzzzzzzzzzz') "
				sql += " AS SortOrder "
			Else
				' Without a company media, every row shares one group label and sort value.
				sql += " ,'Positions' AS Publication, 'Positions' AS SortOrder "
			End If
			sql += "FROM tMediaPosition (nolock) "
			If companyMediaKey > 0 Then
				' The CompanyMediaKey test sits in the ON clause rather than WHERE. This keeps
				' every position of the kind, linked or not, with nulls for unlinked ones.
				sql += " LEFT JOIN vCompanyMediaPosition (nolock) ON tMediaPosition.MediaPositionKey = vCompanyMediaPosition.MediaPositionKey AND vCompanyMediaPosition.CompanyMediaKey = " & companyMediaKey.ToString
			End If
			sql += " WHERE CompanyKey = " & companyKey.ToString & " AND "
			sql += " POKind = " & poKind.ToString


			' When only a company media is given, its ItemKey is read first so the item filter
			' below uses that item.
			If companyMediaKey > 0 And itemKey = 0 Then
				db.RemoveParameters(False)
				dr = db.ExecuteDataRow(CommandType.Text, "SELECT ItemKey FROM tCompanyMedia (nolock) WHERE CompanyMediaKey = " & companyMediaKey.ToString)
				itemKey = dr("ItemKey")
			End If

			' The item filter is always applied. With neither itemKey nor companyMediaKey it
			' becomes ItemKey = 0.
			sql += " AND ItemKey = " & itemKey.ToString

			If activeOnly = True Then
				sql += " AND Active = 1"
			End If

			If excludeList.Length > 0 Then
				sql += " AND MediaPositionKey IN (" & excludeList & ")"
			End If

			' A blank value adds no text filter. Otherwise the value is matched against ID, name
			' or short name, exactly or as a substring.
			If value.Trim.Length > 0 Then
				If validateInput Then
					sql += " AND (UPPER(PositionID) = '" + dbSafeUpperValue + "' OR UPPER(PositionName) = '" & dbSafeUpperValue & "' OR UPPER(PositionShortName) = '" & dbSafeUpperValue & "')"
				Else
					sql += " AND (UPPER(PositionID) LIKE '%" + dbSafeUpperValue + "%' OR UPPER(PositionName) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(PositionShortName) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If


			If companyMediaKey > 0 Then
				' In SQL Server, DESC places nulls last. Positions linked through the join
				' therefore come before unlinked ones, each group ordered by PositionID.
				sql += " ORDER BY CompanyMediaKey DESC, PositionID"
			Else
				sql += " ORDER BY PositionID"
			End If


			execQuery()
			Return setResponse()
		End Function

		''' <summary>
		''' Lists media unit types of one PO kind. Unlike the other lookups there is no CompanyKey
		''' filter, and the kind filter (default 1) is applied even when it is 0.
		''' </summary>
		Public Function mediaUnitType(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response

            Dim poKind As Integer = u.OverrideBlank(parms("poKind"), 1, "")

            sql = "SELECT MediaUnitTypeKey, UnitTypeID, UnitTypeName "
            sql += "FROM tMediaUnitType (nolock) "
            sql += " WHERE POKind = " & poKind.ToString

            If value.Trim.Length > 0 Then
                If validateInput Then
                    sql += " AND (UPPER(UnitTypeID) = '" + dbSafeUpperValue + "' OR UPPER(UnitTypeName) = '" & dbSafeUpperValue & "')"
                Else
                    sql += " AND (UPPER(UnitTypeID) LIKE '%" + dbSafeUpperValue + "%' OR UPPER(UnitTypeName) LIKE '%" & dbSafeUpperValue & "%')"
                End If
            End If

            sql += " ORDER BY UnitTypeID"

            execQuery()
            Return setResponse()

        End Function

		''' <summary>
		''' Lists media worksheets for the company, with a text label for each PO kind.
		''' </summary>
		Public Function mediaWorksheet(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response

			Dim poKind As Integer = u.OverrideBlank(parms("poKind"), 1, "")
			Dim clientKey As Int64 = u.OverrideBlank(parms("clientKey"), 0, "")
			Dim projectKey As Int64 = u.OverrideBlank(parms("projectKey"), 0, "")

			sql = "SELECT MediaWorksheetKey, WorksheetID, WorksheetName, " & vbCrLf
			' POKindLabel maps kinds 1, 2, 4, 5 and 6. Kind 3 and any other value get an empty
			' label.
			sql += " case when POKind = 1 then 'Print' " & vbCrLf
			sql += "      when POKind = 2 then 'Broadcast' " & vbCrLf
			sql += "      when POKind = 4 then 'Interactive' " & vbCrLf
			sql += "      when POKind = 5 then 'OOH' " & vbCrLf
			sql += "      when POKind = 6 then 'Radio' " & vbCrLf
			sql += "      else '' " & vbCrLf
			sql += " end as POKindLabel" & vbCrLf
			sql += "FROM tMediaWorksheet (nolock) " & vbCrLf
			sql += " WHERE CompanyKey = " & companyKey
			' poKind defaults to 1, so only kind-1 worksheets come back unless the caller passes 0
			' or less. clientKey and projectKey filter only when positive.
			If poKind > 0 Then sql += " AND POKind = " & poKind.ToString
			If clientKey > 0 Then sql += " AND ClientKey = " & clientKey.ToString
			If projectKey > 0 Then sql += " AND ProjectKey = " & projectKey.ToString

			If value.Trim.Length > 0 Then
				If validateInput Then
					sql += " AND (UPPER(WorksheetID) = '" + dbSafeUpperValue + "' OR UPPER(WorksheetName) = '" & dbSafeUpperValue & "')"
				Else
					sql += " AND (UPPER(WorksheetID) LIKE '%" + dbSafeUpperValue + "%' OR UPPER(WorksheetName) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If

			sql += " order by WorksheetID "

			execQuery()
			Return setResponse()
		End Function

        ''' <summary>
        ''' Builds one of three item queries. With restrictToGLCompany set, "reports" mode limits
        ''' items to GL companies the user can access. Any other searchMode requires a link to
        ''' exactly glCompanyKey. Without the restriction, no GL company filter applies. All three
        ''' share the same columns, item filters and ordering.
        ''' </summary>
        Public Function item(ByVal request As ASObject) As ASObject
            If Not initRequest(request, True) Then Return response

            Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")
            Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
            Dim glCompanyKey As Int64 = u.OverrideBlank(parms("glCompanyKey"), 0, "")
            ' itemType -1 means all types. 0 and above filter on that exact type.
            Dim itemType As Integer = u.OverrideBlank(parms("itemType"), -1, "")

            sql = ""

            ' restrictToGLCompany runs a query against the user's preferences each time it is
            ' called.
            If restrictToGLCompany() = True Then

                If searchMode = "reports" Then

                    ' DISTINCT is needed because joining through the access tables can yield the
                    ' same item once per GL company the user may use.
                    sql += "select distinct i.*, gla.AccountNumber AS ExpenseAccountNumber, gla.AccountName AS ExpenseAccountName, gla.GLAccountKey AS ExpenseAccountKey, " & vbCrLf
                    sql += " CASE " & vbCrLf
                    ' FormattedName appends the ID only when it is present. For example, ItemName
                    ' "Paper" with ItemID "P1" gives "Paper-P1", and an empty ItemID gives
                    ' "Paper".
                    sql += " WHEN ISNULL(i.ItemID, '') <> '' THEN ISNULL(i.ItemName, '') + '-' + ISNULL(i.ItemID, '') " & vbCrLf
                    sql += " ELSE ISNULL(i.ItemName, '')" & vbCrLf
                    sql += " END AS FormattedName, " & vbCrLf
                    sql += " i.ItemType, " & vbCrLf
                    ' Null, 0 and any type not listed are all described as 'Purchase'.
                    sql += " CASE ISNULL(i.ItemType, 0) " & vbCrLf
                    sql += " WHEN 1 THEN 'Print' " & vbCrLf
                    sql += " WHEN 2 THEN 'Broadcast' " & vbCrLf
                    sql += " WHEN 3 THEN 'Expense Report' " & vbCrLf
                    sql += " WHEN 4 THEN 'Interactive' " & vbCrLf
                    sql += " ELSE 'Purchase' " & vbCrLf
                    sql += " END AS ItemTypeDesc " & vbCrLf
                    sql += " ,d.DepartmentName " & vbCrLf
                    sql += " from tItem i (nolock) " & vbCrLf
                    ' An item is kept only if it is linked to a GL company that appears in the
                    ' current user's access rows.
                    sql += " inner join tGLCompanyAccess glca (nolock) on i.ItemKey = glca.EntityKey and glca.Entity = 'tItem' " & vbCrLf
                    sql += " inner join tUserGLCompanyAccess uglca (nolock) on glca.GLCompanyKey = uglca.GLCompanyKey " & vbCrLf
                    ' Outer joins keep items without an expense account or department, with null
                    ' values in those columns.
                    sql += " left outer join tGLAccount gla (nolock) on ISNULL(i.ExpenseAccountKey,0) = gla.GLAccountKey " & vbCrLf
                    sql += " left outer join tDepartment d (nolock) on i.DepartmentKey = d.DepartmentKey " & vbCrLf
                    sql += " Where i.CompanyKey = " & companyKey & vbCrLf
                    sql += " and uglca.UserKey = " & userKey & vbCrLf

                    ' In reports mode glCompanyKey is optional and only narrows the user's
                    ' accessible GL companies further.
                    If glCompanyKey > 0 Then
                        sql += " and glca.GLCompanyKey = " & glCompanyKey & vbCrLf
                    End If

                    If activeOnly = True Then
                        sql += " AND i.Active = 1" & vbCrLf
                    End If

                    If itemType >= 0 Then
                        sql += " AND i.ItemType = " & itemType & vbCrLf
                    End If

                    ' The text filter is skipped when dbSafeUpperValue is empty. This differs from
                    ' the other lookups, which test value.Trim.
                    If dbSafeUpperValue.Length > 0 Then
                        If validateInput = True Then
                            sql += " AND (" & vbCrLf
                            sql += "     UPPER(i.ItemName) = '" & dbSafeUpperValue & "' " & vbCrLf
                            sql += " OR  UPPER(i.ItemID) = '" & dbSafeUpperValue & "' " & vbCrLf
                            sql += "     )" & vbCrLf
                        Else
                            sql += " AND ( " & vbCrLf
                            sql += "      UPPER(i.ItemName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                            sql += " OR   UPPER(i.ItemID) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                            sql += "     )" & vbCrLf
                        End If
                    End If
                    sql += " order by i.ItemType, i.ItemID, i.ItemName" & vbCrLf

                Else

                    ' Non-report modes skip the user-access join and require a link to
                    ' glCompanyKey itself. With the default of 0, only items linked to GL company
                    ' 0 match.
                    sql += "select distinct i.*, gla.AccountNumber AS ExpenseAccountNumber, gla.AccountName AS ExpenseAccountName, gla.GLAccountKey AS ExpenseAccountKey, " & vbCrLf
                    sql += " CASE " & vbCrLf
                    sql += " WHEN ISNULL(i.ItemID, '') <> '' THEN ISNULL(i.ItemName, '') + '-' + ISNULL(i.ItemID, '') " & vbCrLf
                    sql += " ELSE ISNULL(i.ItemName, '')" & vbCrLf
                    sql += " END AS FormattedName, " & vbCrLf
                    sql += " i.ItemType, " & vbCrLf
                    sql += " CASE ISNULL(i.ItemType, 0) " & vbCrLf
                    sql += " WHEN 1 THEN 'Print' " & vbCrLf
                    sql += " WHEN 2 THEN 'Broadcast' " & vbCrLf
                    sql += " WHEN 3 THEN 'Expense Report' " & vbCrLf
                    sql += " WHEN 4 THEN 'Interactive' " & vbCrLf
                    sql += " ELSE 'Purchase' " & vbCrLf
                    sql += " END AS ItemTypeDesc " & vbCrLf
                    sql += " ,d.DepartmentName " & vbCrLf
                    sql += " from tItem i (nolock) " & vbCrLf
                    sql += " inner join tGLCompanyAccess glca (nolock) on i.ItemKey = glca.EntityKey and glca.Entity = 'tItem' " & vbCrLf
                    sql += " LEFT OUTER JOIN tGLAccount gla (nolock) on ISNULL(i.ExpenseAccountKey,0) = gla.GLAccountKey " & vbCrLf
                    sql += " left outer join tDepartment d (nolock) on i.DepartmentKey = d.DepartmentKey " & vbCrLf
                    sql += " Where i.CompanyKey = " & companyKey & vbCrLf
                    sql += " and glca.GLCompanyKey = " & glCompanyKey & vbCrLf

                    If activeOnly = True Then
                        sql += " AND i.Active = 1" & vbCrLf
                    End If

                    If itemType >= 0 Then
                        sql += " AND i.ItemType = " & itemType & vbCrLf
                    End If

                    If dbSafeUpperValue.Length > 0 Then
                        If validateInput = True Then
                            sql += " AND (" & vbCrLf
                            sql += "     UPPER(i.ItemName) = '" & dbSafeUpperValue & "' " & vbCrLf
                            sql += " OR  UPPER(i.ItemID) = '" & dbSafeUpperValue & "' " & vbCrLf
                            sql += "     )" & vbCrLf
                        Else
                            sql += " AND ( " & vbCrLf
                            sql += "      UPPER(i.ItemName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                            sql += " OR   UPPER(i.ItemID) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                            sql += "     )" & vbCrLf
                        End If
                    End If
                    sql += " order by i.ItemType, i.ItemID, i.ItemName" & vbCrLf

                End If

            Else

                ' Without the restriction there are no GL company joins, glCompanyKey is ignored,
                ' and DISTINCT is not used.
                sql += "select i.*, gla.AccountNumber AS ExpenseAccountNumber, gla.AccountName AS ExpenseAccountName, gla.GLAccountKey AS ExpenseAccountKey, " & vbCrLf
                sql += " CASE " & vbCrLf
                sql += " WHEN ISNULL(i.ItemID, '') <> '' THEN ISNULL(i.ItemName, '') + '-' + ISNULL(i.ItemID, '') " & vbCrLf
                sql += " ELSE ISNULL(i.ItemName, '')" & vbCrLf
                sql += " END AS FormattedName, " & vbCrLf
                sql += " i.ItemType, " & vbCrLf
                sql += " CASE ISNULL(i.ItemType, 0) " & vbCrLf
                sql += " WHEN 1 THEN 'Print' " & vbCrLf
                sql += " WHEN 2 THEN 'Broadcast' " & vbCrLf
                sql += " WHEN 3 THEN 'Expense Report' " & vbCrLf
                sql += " WHEN 4 THEN 'Interactive' " & vbCrLf
                sql += " ELSE 'Purchase' " & vbCrLf
                sql += " END AS ItemTypeDesc " & vbCrLf
                sql += " ,d.DepartmentName " & vbCrLf
                sql += " from tItem i (nolock) " & vbCrLf
                sql += " LEFT OUTER JOIN tGLAccount gla (nolock) on ISNULL(i.ExpenseAccountKey,0) = gla.GLAccountKey " & vbCrLf
                sql += " left outer join tDepartment d (nolock) on i.DepartmentKey = d.DepartmentKey " & vbCrLf
                sql += " Where i.CompanyKey = " & companyKey & vbCrLf

                If activeOnly = True Then
                    sql += " AND i.Active = 1" & vbCrLf
                End If

                If itemType >= 0 Then
                    sql += " AND i.ItemType = " & itemType & vbCrLf
                End If

                ' Same exact or substring match on ItemName or ItemID as in the restricted
                ' branches.
                If dbSafeUpperValue.Length > 0 Then
                If validateInput = True Then
                    sql += " AND (" & vbCrLf
                    sql += "     UPPER(i.ItemName) = '" & dbSafeUpperValue & "' " & vbCrLf
                    sql += " OR  UPPER(i.ItemID) = '" & dbSafeUpperValue & "' " & vbCrLf
                    sql += "     )" & vbCrLf
                Else
                    sql += " AND ( " & vbCrLf
                    sql += "      UPPER(i.ItemName) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                    sql += " OR   UPPER(i.ItemID) like '%" & dbSafeUpperValue & "%' " & vbCrLf
                    sql += "     )" & vbCrLf
                End If
                End If
                sql += " order by i.ItemType, i.ItemID, i.ItemName" & vbCrLf

            End If

            execQuery()
            Return setResponse()
        End Function

        ''' <summary>
        ''' Reads the RestrictToGLCompany preference for the current user. The preference comes from
        ''' the user's owner company when OwnerCompanyKey is set, otherwise from the user's own
        ''' company.
        ''' </summary>
        Protected Function restrictToGLCompany() As Boolean
            Dim tempSql As String
            tempSql = "Select ISNULL(RestrictToGLCompany, 0) as restrictToGLCompany "
            tempSql += " from tUser u (nolock) "
            tempSql += " inner join tPreference p (nolock) on p.CompanyKey = ISNULL(u.OwnerCompanyKey, u.CompanyKey)"
            tempSql += " Where u.UserKey = " & userKey

            Dim restrictFlag As Integer

            db.RemoveParameters(False)
            ' ISNULL turns a missing preference value into 0. Only a stored 1 yields True; any
            ' other value yields False.
            restrictFlag = db.ExecScalar(CommandType.Text, tempSql)

            If restrictFlag = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class


End Namespace

Imports com.TheSilentGroup.Fluorine

Namespace CommonFunctions

	Partial Public Class Lookup
		Inherits RemoteObjectHandler

		''' <summary>
		''' When initRequest returns False, the method returns the response field as it stands and
		''' builds no query; every lookup in this class starts with the same guard.
		''' </summary>
		Public Function estimate(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			' A missing key becomes 0, and the checks below add a key filter only when it is above
			' 0, so project, campaign and lead each narrow the list independently.
			Dim projectKey As Long = u.OverrideBlank(parms("projectKey"), 0L, "")
			Dim campaignKey As Long = u.OverrideBlank(parms("campaignKey"), 0L, "")
			Dim leadKey As Long = u.OverrideBlank(parms("leadKey"), 0L, "")

			sql = "Select EstimateKey, ltrim(rtrim(EstimateNumber)) as EstimateNumber, ltrim(rtrim(EstimateName)) as EstimateName "
			' The reported total adds TaxableTotal to EstimateTotal. InternalStatus 1 to 4 becomes
			' a label, for example 4 gives 'Approved', and any other value gives a NULL
			' EstimateStatus.
			sql &= " ,EstimateTotal + TaxableTotal as EstimateTotal, case InternalStatus When 1 then 'Not Sent For Approval' When 2 Then 'Sent For Approval' When 3 then 'Rejected' When 4 then 'Approved' end as EstimateStatus "
			sql &= " from tEstimate (nolock) "
			sql &= " Where CompanyKey = " & companyKey

			If projectKey > 0 Then
				sql &= " And ProjectKey = " & projectKey
			End If

			If campaignKey > 0 Then
				sql &= " And CampaignKey = " & campaignKey
			End If

			If leadKey > 0 Then
				sql &= " And LeadKey = " & leadKey
			End If

			' With validateInput set, only an estimate whose number or name equals the upper-cased
			' search text is kept; otherwise either column only has to contain it. Blank search
			' text adds no text filter in either mode.
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql &= " AND (UPPER(EstimateNumber) = '" & dbSafeUpperValue & "' "
					sql &= " OR UPPER(EstimateName) = '" & dbSafeUpperValue & "') "
				End If
			Else
				If value.Trim.Length > 0 Then
					sql &= " AND (UPPER(EstimateNumber) like '%" & dbSafeUpperValue & "%' "
					sql &= " OR UPPER(EstimateName) like '%" & dbSafeUpperValue & "%') "
				End If
			End If

			sql &= " Order By EstimateNumber"

			execQuery()
			Return setResponse()
		End Function

		Public Function vendorContact(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			' No default vendor is substituted: a missing vendorKey becomes 0 and the query then
			' looks for users whose CompanyKey is 0.
			Dim vendorKey As Long = u.OverrideBlank(parms("vendorKey"), 0L, "")


			' NameTitle joins first and last name with a space and appends '-' plus the title when
			' one exists. For example, Ann, Lee and Buyer give 'Ann Lee-Buyer', and a NULL title
			' gives 'Ann Lee'. Only active users owned by the caller's company are listed.
			sql = "SELECT   u.UserKey,    CASE WHEN u.Title IS NULL" _
				& " THEN ISNULL(u.FirstName,'') + ' ' + ISNULL(u.LastName,'')" _
				& "        ELSE ISNULL(u.FirstName,'') + ' ' + ISNULL(u.LastName,'') + '-' + ISNULL(u.Title,'') END" _
				& " AS NameTitle" _
				& " FROM tUser u (nolock)" _
				& " WHERE    u.CompanyKey = " & vendorKey.ToString & "" _
				& " AND    u.Active = 1" _
				& " AND    u.OwnerCompanyKey = " & companyKey

			execQuery()
			Return setResponse()
		End Function

		Public Function purchaseOrder(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			' The default is -1 because the kind filter below is applied for any value of 0 or
			' more, so kind 0 can still be requested explicitly.
			Dim restrictKind As Integer = u.OverrideBlank(parms("restrictKind"), -1L, "")
			Dim restrictVendorKey As Long = u.OverrideBlank(parms("restrictVendorKey"), 0L, "")
			Dim approvedOnly As Boolean = u.OverrideBlank(parms("approvedOnly"), False, "")
			Dim openOnly As Boolean = u.OverrideBlank(parms("openOnly"), False, "")

			sql = "SELECT	po.PurchaseOrderKey,"
			sql &= "	po.PurchaseOrderNumber,"
			sql &= "	po.PODate,"
			sql &= "	po.VendorKey,"
			sql &= "	v.VendorID,"
			sql &= "	v.CompanyName  as VendorName,"
			' Both sums run over the purchase order's detail lines, so the SELECT needs the GROUP
			' BY below. For example, details costing 600 and 400 with 250 applied give POTotal
			' 1000 and POOpen 750.
			sql &= "	ISNULL(Sum(pod.TotalCost), 0) as POTotal,"
			sql &= "	ISNULL(Sum(pod.TotalCost), 0) - isnull(Sum(pod.AppliedCost), 0) AS POOpen"
			sql &= " FROM	tPurchaseOrder po (NOLOCK)"
			sql &= "	inner join tCompany v (nolock) on po.VendorKey = v.CompanyKey "
			' This is an inner join, so a purchase order with no detail lines does not appear in
			' the list at all.
			sql &= "	inner join tPurchaseOrderDetail pod (NOLOCK) on po.PurchaseOrderKey = pod.PurchaseOrderKey"
			sql &= " WHERE po.CompanyKey = " & companyKey
			If approvedOnly Then
				' approved POs only
				sql &= " AND   po.Status   = 4	"
			End If

			If openOnly Then
				' open POs only
				sql &= " AND   po.Closed   = 0  "
			End If

			If restrictKind >= 0 Then
				sql &= " AND po.POKind = " & restrictKind

			End If

			If restrictVendorKey > 0 Then
				sql &= " AND po.VendorKey = " & restrictVendorKey
			End If

			' In exact mode the order number must equal the search text; otherwise a substring
			' match is used. The substring branch tests dbSafeUpperValue rather than value for
			' emptiness.
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql &= " AND UPPER(po.PurchaseOrderNumber) = '" & dbSafeUpperValue & "' "
				End If
			Else
				If dbSafeUpperValue.Length > 0 Then
					sql &= " AND UPPER(po.PurchaseOrderNumber) like '%" & dbSafeUpperValue & "%'"
				End If
			End If
			' Purchase orders with a NULL number are always excluded, whatever the other filters
			' are.
			sql &= " AND po.PurchaseOrderNumber is not null "
			' SQL requires every non-aggregated column in the SELECT to appear here, so a column
			' added to the SELECT list above must also be added to this list.
			sql &= " GROUP BY "
			sql &= " po.PurchaseOrderKey,"
			sql &= " po.PurchaseOrderNumber,"
			sql &= " po.PODate,"
			sql &= " po.VendorKey,"
			sql &= " v.VendorID,"
			sql &= " v.CompanyName "

			sql &= " ORDER BY po.PurchaseOrderNumber"

			execQuery()
			Return setResponse()
		End Function

		Public Function purchaseOrderType(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			' All columns of the type row are returned, so the caller receives whatever columns
			' the table holds.
			sql = "SELECT * "
			sql &= "FROM tPurchaseOrderType (nolock) "
			sql &= "WHERE CompanyKey = " & companyKey
			If activeOnly Then
				sql &= " AND Active = 1 "
			End If
			sql &= "Order BY PurchaseOrderTypeName "

			execQuery()
			Return setResponse()
		End Function

		Public Function clientDivision(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), 0L, "")

			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "SELECT ClientDivisionKey, DivisionName "
			sql &= "FROM tClientDivision (nolock) "
			' A clientKey of 0 returns the divisions of every client in the company; a given key
			' narrows the list to that client's divisions.
			If clientKey = 0 Then
				sql &= "WHERE CompanyKey = " & companyKey
			Else
				sql &= "WHERE ClientKey = " & clientKey.ToString & " AND CompanyKey = " & companyKey
			End If

			If activeOnly Then
				sql &= " AND Active = 1"
			End If

			execQuery()
			Return setResponse()
		End Function

		Public Function clientProduct(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), 0L, "")
			Dim clientDivisionKey As Long = u.OverrideBlank(parms("clientDivisionKey"), 0L, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "SELECT ClientProductKey, ProductName "
			sql &= "FROM tClientProduct (nolock) "
			' The client filter is always applied, so a missing clientKey becomes 0 and matches
			' only products stored with ClientKey 0.
			sql &= "WHERE ClientKey = " & clientKey.ToString
			' The subquery keeps only products of clients owned by the caller's company, so a
			' client key from another company yields no rows.
			sql &= " AND ClientKey IN (SELECT CompanyKey FROM tCompany (nolock) WHERE OwnerCompanyKey = " & companyKey & ")"
			' Without a division only undivided products are returned. With one, undivided
			' products plus that division's products are returned; for example, division 7 yields
			' products with a NULL or 0 division and those with division 7.
			If clientDivisionKey = 0 Then
				sql &= " AND isnull(ClientDivisionKey, 0) = 0 "
			Else
				sql &= " AND ( isnull(ClientDivisionKey,0) = 0 OR ClientDivisionKey = " & clientDivisionKey.ToString & " ) "
			End If

			If activeOnly Then
				sql &= " AND Active = 1"
			End If

			execQuery()
			Return setResponse()
		End Function

		Public Function mediaSpace(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			' poKind defaults to 1 here, and the filter below is always applied.
			Dim poKind As Integer = u.OverrideBlank(parms("poKind"), 1L, "")
			Dim itemKey As Long = u.OverrideBlank(parms("itemKey"), 0L, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			Dim mediaUnitTypeKey As Long = u.OverrideBlank(parms("mediaUnitTypeKey"), 0L, "")
			Dim companyMediaKey As Long = u.OverrideBlank(parms("companyMediaKey"), 0L, "")
			Dim filter As String = ""

			sql = "SELECT tMediaSpace.MediaSpaceKey, SpaceID, SpaceName, SpaceShortName "
			' When a company media is given, spaces linked to it through vCompanyMediaSpace carry
			' its Publication. Unlinked spaces are labelled 'Other Spaces' and get a run of z's as
			' SortOrder, so they sort after named publications.
			If companyMediaKey > 0 Then
				sql &= " ,ISNULL(vCompanyMediaSpace.Publication, 'Other Spaces') AS Publication, ISNULL(vCompanyMediaSpace.Publication, 'zzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzz') AS SortOrder "
			Else
				sql &= " ,'Spaces' AS Publication ,'Spaces' AS SortOrder "
			End If
			sql &= " FROM tMediaSpace (nolock) "
			If companyMediaKey > 0 Then
				sql &= " LEFT JOIN vCompanyMediaSpace (nolock) ON tMediaSpace.MediaSpaceKey = vCompanyMediaSpace.MediaSpaceKey AND vCompanyMediaSpace.CompanyMediaKey = " & companyMediaKey.ToString
			End If
			sql &= " WHERE CompanyKey = " & companyKey.ToString & " AND "
			sql &= " POKind = " & poKind.ToString
			' When only companyMediaKey is passed, the item key is read from that tCompanyMedia
			' row before the item filter is added. A missing row makes drCompanyMedia Nothing, and
			' the next line then fails.
			If (companyMediaKey > 0) And (itemKey = 0) Then
				d.RemoveParameters(False)
				Dim drCompanyMedia As DataRow = d.ExecuteDataRow(CommandType.Text, "SELECT ItemKey FROM tCompanyMedia (nolock) WHERE CompanyMediaKey = " & companyMediaKey.ToString)
				itemKey = drCompanyMedia("ItemKey")
			End If
			' The item filter is always applied, so with neither itemKey nor companyMediaKey only
			' spaces stored with ItemKey 0 match.
			sql &= " AND ItemKey = " & itemKey.ToString

			If activeOnly Then
				sql &= " AND Active = 1"
			End If

			If mediaUnitTypeKey > 0 Then
				sql &= " AND MediaUnitTypeKey = " & mediaUnitTypeKey.ToString
			End If

			If filter.Length > 0 Then
				sql &= " AND MediaSpaceKey IN (" & filter & ")"
			End If

			' Exact mode compares the search text with the space ID, name and short name;
			' otherwise any of the three may contain it.
			If Not value.Trim.Length = 0 Then
				If validateInput Then
					sql &= " AND (UPPER(SpaceID) = '" & dbSafeUpperValue & "' OR UPPER(SpaceName) = '" & dbSafeUpperValue & "' OR UPPER(SpaceShortName) = '" & dbSafeUpperValue & "')"
				Else
					sql &= " AND (UPPER(SpaceID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(SpaceName) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(SpaceShortName) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If

			' Unlinked spaces have a NULL CompanyMediaKey from the left join, and SQL Server sorts
			' NULLs last in descending order, so linked spaces come first and each group is then
			' ordered by SpaceID.
			If companyMediaKey > 0 Then
				sql &= " ORDER BY CompanyMediaKey DESC, SpaceID"
			Else
				sql &= " ORDER BY SpaceID"
			End If

			execQuery()
			Return setResponse()
		End Function

		Public Function mediaPremium(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			' The defaults match mediaSpace, but here the item filter is added only when itemKey
			' is above 0, and no item is looked up from the company media.
			Dim poKind As Integer = u.OverrideBlank(parms("poKind"), 1L, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			Dim itemKey As Long = u.OverrideBlank(parms("itemKey"), 0L, "")
			Dim companyMediaKey As Long = u.OverrideBlank(parms("companyMediaKey"), 0L, "")

			sql = "SELECT tMediaPremium.MediaPremiumKey, PremiumID, PremiumName "
			' The Publication and SortOrder columns follow the same rule as in mediaSpace:
			' premiums not linked to the company media become 'Other Premiums' and sort last.
			If companyMediaKey > 0 Then
				sql &= " ,ISNULL(vCompanyMediaPremium.Publication, 'Other Premiums') AS Publication, ISNULL(vCompanyMediaPremium.Publication, 'zzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzz') AS SortOrder"
			Else
				sql &= " ,'Premiums' AS Publication, 'Premiums' AS SortOrder "
			End If

			sql &= " FROM tMediaPremium (nolock)"
			If companyMediaKey > 0 Then
				sql &= " LEFT JOIN vCompanyMediaPremium (nolock) ON tMediaPremium.MediaPremiumKey = vCompanyMediaPremium.MediaPremiumKey AND vCompanyMediaPremium.CompanyMediaKey = " & companyMediaKey.ToString
			End If
			sql &= " WHERE CompanyKey = " & companyKey.ToString
			sql &= " AND POKind = " & poKind.ToString
			If activeOnly Then
				sql &= " AND Active = 1"
			End If
			If itemKey > 0 Then
				sql &= " AND ItemKey = " & itemKey.ToString
			End If

			If value.Trim.Length > 0 Then
				If validateInput Then
					sql &= " AND (UPPER(PremiumID) = '" & dbSafeUpperValue & "' OR UPPER(PremiumName) = '" & dbSafeUpperValue & "')"
				Else
					sql &= " AND (UPPER(PremiumID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(PremiumName) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If

			' Descending CompanyMediaKey puts premiums linked to the company media before the
			' unlinked ones, whose key is NULL from the left join.
			If companyMediaKey > 0 Then
				sql &= " ORDER BY CompanyMediaKey DESC, PremiumID"
			Else
				sql &= " ORDER BY PremiumID"
			End If

			execQuery()
			Return setResponse()
		End Function

		Public Function companyMediaContract(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			Dim companyMediaKey As Long = u.OverrideBlank(parms("companyMediaKey"), 0L, "")
			' The date is taken as passed, with no blank default; Date.MinValue is treated below
			' as no date.
			Dim dateFilter As Date = parms("dateFilter")
			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), 0L, "")

			sql = "SELECT cmc.CompanyMediaContractKey, cmc.ContractID, cmc.ContractName"
			sql &= " FROM tCompanyMediaContract cmc (nolock)"
			' The client table is joined only when a client is given, because the client condition
			' further down refers to its alias.
			If clientKey > 0 Then
				sql &= " LEFT JOIN tCompanyMediaContractClient cmcc (nolock) ON cmc.CompanyMediaContractKey = cmcc.CompanyMediaContractKey"
			End If
			sql &= " WHERE cmc.CompanyKey = " & companyKey.ToString
			If companyMediaKey > 0 Then
				sql &= " AND CompanyMediaKey = " & companyMediaKey
			End If
			' BETWEEN is inclusive, so a contract running from 1 March to 31 March matches a
			' filter date of exactly 31 March.
			If IsDate(dateFilter) AndAlso dateFilter <> Date.MinValue Then
				sql &= " AND '" & u.getSQLDate(dateFilter) & "' BETWEEN StartDate AND EndDate"
			End If
			If clientKey > 0 Then
				' Contracts with no client rows are kept as open to every client; otherwise a
				' contract must list this client.
				sql &= " AND (cmcc.CompanyKey IS NULL OR cmcc.CompanyKey = " & clientKey.ToString & ")"
			End If

			If value.Trim.Length > 0 Then
				If validateInput Then
					sql &= " AND (UPPER(ContractID) = '" & dbSafeUpperValue & "' OR UPPER(ContractName) = '" & dbSafeUpperValue & "')"
				Else
					sql &= " AND (UPPER(ContractID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(ContractName) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If

			sql &= " ORDER BY ContractID"

			execQuery()
			Return setResponse()
		End Function

		Public Function mediaCategory(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			' Unlike the other media lookups, poKind defaults to 0 here, and both poKind and
			' itemKey are always applied as filters.
			Dim poKind As Long = u.OverrideBlank(parms("poKind"), 0L, "")
			Dim itemKey As Long = u.OverrideBlank(parms("itemKey"), 0L, "")

			sql = "SELECT MediaCategoryKey, CategoryID, CategoryName, CategoryShortName"
			sql &= " FROM tMediaCategory (nolock)"
			sql &= " WHERE CompanyKey = " & companyKey.ToString
			sql &= " AND POKind = " & poKind
			sql &= " AND ItemKey = " & itemKey.ToString
			If activeOnly Then
				sql &= " AND Active = 1"
			End If

			If value.Trim.Length > 0 Then
				If validateInput Then
					sql &= " AND (UPPER(CategoryID) = '" & dbSafeUpperValue & "' OR UPPER(CategoryName) = '" & dbSafeUpperValue & "' OR UPPER(CategoryShortName) = '" & dbSafeUpperValue & "')"
				Else
					sql &= " AND (UPPER(CategoryID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(CategoryName) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(CategoryShortName) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If

			sql &= " ORDER BY CategoryID"

			execQuery()
			Return setResponse()
		End Function

		Public Function mediaStdComment(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True, False) Then
				Return response
			End If

			Dim poKind As Integer = u.OverrideBlank(parms("poKind"), 1L, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			' Active is returned so the caller can see the status of each comment when inactive
			' ones are included.
			sql = "SELECT MediaStdCommentKey, CommentID, Comment, Active "
			sql &= "FROM tMediaStdComment (nolock) "
			sql &= "WHERE CompanyKey = " & companyKey.ToString & " AND "
			sql &= "POKind = " & poKind.ToString

			If activeOnly Then
				sql &= " AND Active = 1"
			End If

			If value.Trim.Length > 0 Then
				If validateInput Then
					sql &= " AND (UPPER(CommentID) = '" & dbSafeUpperValue & "' OR UPPER(Comment) = '" & dbSafeUpperValue & "')"
				Else
					sql &= " AND (UPPER(CommentID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(Comment) LIKE '%" & dbSafeUpperValue & "%')"
				End If
			End If

			sql &= " ORDER BY CommentID"

			execQuery()
			Return setResponse()
		End Function


	End Class

End Namespace

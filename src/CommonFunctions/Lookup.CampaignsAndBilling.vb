' Answers lookup requests for campaigns, campaign segments, retainers, billing groups and
' currencies by building a SQL string for each request. Each method calls initRequest and returns
' the prepared response early if it fails. It then reads its parameters, appends filters to the
' shared sql field, runs execQuery and returns setResponse, so that order must hold. Search text
' is matched exactly when validateInput is set and as a contained substring otherwise, always in
' upper case through dbSafeUpperValue. Every query is scoped to the caller's companyKey, and
' optional GL company filters can narrow rows further.
Imports System.Web

Namespace CommonFunctions

	Partial Public Class Lookup
		Inherits RemoteObjectHandler

#Region " Private Vars "

#End Region

#Region " Init "

		''' <summary>
		''' Lists campaigns with their client's ID and name and a segment count, ordered by campaign
		''' ID. Client filtering follows one of three exclusive modes: clientsMatch, a plain client
		''' or parent match, or billByCampaignOnly.
		''' </summary>
		Public Function campaign(ByVal request As com.TheSilentGroup.Fluorine.ASObject) As com.TheSilentGroup.Fluorine.ASObject

			If Not initRequest(request) Then Return response

			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), True, "")
			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), 0L, "")
			Dim billByCampaignOnly As Boolean = u.OverrideBlank(parms("billByCampaignOnly"), False, "")
			Dim requireCompany As Boolean = u.OverrideBlank(parms("requireCompany"), False, "")
			Dim includeBillByProject As Boolean = u.OverrideBlank(parms("includeBillByProject"), False, "")
			' A value of -1 means no particular GL company was asked for, so the equality filter
			' further down is skipped.
			Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), -1L, "")
			Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")
			Dim clientsMatch As Boolean = u.OverrideBlank(parms("clientsMatch"), False, "")
			Dim restrictSearchToLabelField As Boolean = u.OverrideBlank(parms("restrictSearchToLabelField"), False, "")
			' Used only with restrictSearchToLabelField. "ID" searches the campaign and customer
			' ID columns, and any other value searches the campaign and company name columns.
			Dim setIDField As String = u.OverrideBlank(parms("setIDField"), "Name")

			sql = "Select ca.CampaignKey, ca.CampaignID, ca.CampaignName, c.CustomerID, c.CompanyName, ISNULL(cs.SegmentCount, 0) AS SegmentCount from tCampaign ca (nolock) "
			sql &= " inner join tCompany c (nolock) on ca.ClientKey = c.CompanyKey "
			' The grouped subquery is left-joined so campaigns without segments still appear, and
			' ISNULL turns their missing count into 0.
			sql &= " LEFT JOIN (SELECT COUNT(*) AS SegmentCount, CampaignKey FROM tCampaignSegment (nolock) GROUP BY CampaignKey) cs ON ca.CampaignKey = cs.CampaignKey"
			sql &= " Where ca.CompanyKey = " & companyKey
			If activeOnly Then sql &= " and ca.Active = 1 and c.Active = 1"
			If validateInput Then
				' In validate mode a blank value adds no text filter, so every campaign that
				' passes the other filters is returned.
				If value.Trim.Length > 0 Then
					If restrictSearchToLabelField Then
						sql &= " AND (UPPER(ca." & IIf(setIDField = "ID", "CampaignID", "CampaignName") & ") = '" & dbSafeUpperValue & "'"
						sql &= "  OR UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") = '" & dbSafeUpperValue & "')"
					Else
						sql &= " AND ((UPPER(ca.CampaignID) = '" & dbSafeUpperValue & "' OR UPPER(ca.CampaignName) = '" & dbSafeUpperValue & "')"
						sql &= "  OR (UPPER(c.CustomerID) = '" & dbSafeUpperValue & "' OR UPPER(c.CompanyName) = '" & dbSafeUpperValue & "'))"
					End If
				End If
			Else
				If dbSafeUpperValue.Length > 0 Then
					If restrictSearchToLabelField Then
						sql &= " AND (UPPER(ca." & IIf(setIDField = "ID", "CampaignID", "CampaignName") & ") LIKE '%" & dbSafeUpperValue & "%'"
						sql &= "  OR UPPER(c." & IIf(setIDField = "ID", "CustomerID", "CompanyName") & ") LIKE '%" & dbSafeUpperValue & "%' )"
					Else
						sql &= " AND ((UPPER(ca.CampaignID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(ca.CampaignName) LIKE '%" & dbSafeUpperValue & "%')"
						sql &= "  OR (UPPER(c.CustomerID) LIKE '%" & dbSafeUpperValue & "%' OR UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%'))"
					End If
				End If
			End If

			' clientsMatch takes precedence. When it is set, the billByCampaignOnly and
			' requireCompany client rules in the Else branch are not applied.
			If clientsMatch Then
				If u.OverrideBlank(parms("includeChildCompanies"), False, "") Then
					' For example, with clientKey 42 this keeps campaigns whose client is company
					' 42 or any company whose ParentCompanyKey is 42.
					sql &= " AND (ca.ClientKey IN (SELECT CompanyKey FROM tCompany WHERE CompanyKey = " & clientKey & " OR ParentCompanyKey = " & clientKey & "))"
				Else
					sql &= " AND ca.ClientKey = " & clientKey
				End If
			Else
				If Not billByCampaignOnly Then
					' requireCompany forces the client filter even when clientKey is 0. With
					' clientKey 0 this then matches only campaigns whose ClientKey is 0 or equals
					' the ParentCompanyKey of company 0.
					If requireCompany Or clientKey > 0 Then
						If includeBillByProject Then
							' Widens the client match so that campaigns whose BillBy is 1 or null
							' are also kept, whatever their client.
							sql &= " AND ((ca.ClientKey = " & clientKey & " OR ca.ClientKey in (Select ParentCompanyKey from tCompany Where CompanyKey = " & clientKey & ")) OR ISNULL(ca.BillBy, 1) = 1)"
						Else
							sql &= " AND (ca.ClientKey = " & clientKey & " OR ca.ClientKey in (Select ParentCompanyKey from tCompany Where CompanyKey = " & clientKey & "))"
						End If
					End If
				End If
			End If

			' Applies regardless of clientsMatch, so both branches are limited to campaigns with
			' BillBy 2 when this flag is set.
			If billByCampaignOnly Then sql &= " AND ca.BillBy = 2 "

			If restrictToGLCompany() Then
				If glCompanyKey <> -1 Then
					sql &= " AND isnull(ca.GLCompanyKey, 0) = " & glCompanyKey
				End If
				' Any search mode except "transactions" also limits campaigns to the GL companies
				' listed for this user in tUserGLCompanyAccess. A null GL company counts as 0.
				If searchMode <> "transactions" Then sql &= " AND isnull(ca.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") "
			End If

			sql &= " Order By ca.CampaignID"

			execQuery()

			Return setResponse()

		End Function

		''' <summary>
		''' Lists the segments of one campaign in DisplayOrder, optionally filtered by segment name.
		''' </summary>
		Public Function campaignSegment(ByVal request As com.TheSilentGroup.Fluorine.ASObject) As com.TheSilentGroup.Fluorine.ASObject

			If Not initRequest(request) Then Return response

			Dim campaignKey As Long = u.OverrideBlank(parms("campaignKey"), 0L, "")

			sql = "Select cs.CampaignSegmentKey, cs.SegmentName from tCampaignSegment cs (nolock) "
			sql &= " Where cs.CampaignKey = " & campaignKey
			' Returns rows only when the campaign belongs to the caller's company, so a key from
			' another company yields an empty list.
			sql &= " AND cs.CampaignKey IN (Select CampaignKey from tCampaign (nolock) Where CompanyKey = " & companyKey & ")"
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql &= " AND UPPER(SegmentName) = '" & dbSafeUpperValue & "' "
				End If
			Else
				If value.Trim.Length > 0 Then
					sql &= " AND UPPER(SegmentName) like '%" & dbSafeUpperValue & "%' "
				End If
			End If

			sql &= " Order By DisplayOrder"

			execQuery()
			Return setResponse()

		End Function

		''' <summary>
		''' Lists retainers with their client's ID and name, ordered by title.
		''' </summary>
		Public Function retainer(ByVal request As com.TheSilentGroup.Fluorine.ASObject) As com.TheSilentGroup.Fluorine.ASObject

			If Not initRequest(request) Then Return response

			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), True, "")
			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), 0L, "")
			Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), -1L, "")
			Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")

			sql = "Select r.RetainerKey, r.Title, c.CustomerID, c.CompanyName from tRetainer r (nolock) "
			sql &= " inner join tCompany c (nolock) on r.ClientKey = c.CompanyKey"
			sql &= " Where r.CompanyKey = " & companyKey
			If activeOnly Then sql &= " and r.Active = 1"
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql &= " AND UPPER(r.Title) = '" & dbSafeUpperValue & "' "
				End If
			Else
				If dbSafeUpperValue.Length > 0 Then
					sql &= " AND UPPER(r.Title) like '%" & dbSafeUpperValue & "%' "
				End If
			End If
			' A clientKey of 0, which is the default, leaves retainers of all clients in the list.
			If clientKey > 0 Then sql &= " and r.ClientKey = " & clientKey


			' The user's session settings, loaded by userKey, decide whether any GL company
			' filtering is applied.
			Dim oData As New DBSession()
			oData.Load("user", userKey, False)

			If oData.UseGLCompanies Then
				' Only positive keys filter here, so passing 0 does not select unassigned
				' retainers. billingGroup treats 0 differently.
				If glCompanyKey > 0 Then sql &= " AND isnull(r.GLCompanyKey, 0) = " & glCompanyKey
				If oData.RestrictToGLCompany And searchMode <> "transactions" Then
					sql &= " AND isnull(r.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") "
				End If
			End If
			sql &= " Order By r.Title"

			execQuery()

			Return setResponse()

		End Function

		''' <summary>
		''' Lists billing groups with their GL company ID and name. The left join keeps groups that
		''' have no GL company.
		''' </summary>
		Public Function billingGroup(ByVal request As com.TheSilentGroup.Fluorine.ASObject) As com.TheSilentGroup.Fluorine.ASObject

			If Not initRequest(request, True, False) Then Return response

			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), True, "")
			Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), -1L, "")
			Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")

			sql = "Select bg.*, glc.GLCompanyID, glc.GLCompanyName from tBillingGroup bg (nolock) "
			sql &= " left join tGLCompany glc (nolock) on bg.GLCompanyKey = glc.GLCompanyKey"
			sql &= " Where bg.CompanyKey = " & companyKey
			If activeOnly Then sql &= " and bg.Active = 1"
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql &= " AND UPPER(bg.BillingGroupCode) = '" & dbSafeUpperValue & "' "
				End If
			Else
				If dbSafeUpperValue.Length > 0 Then
					' Search mode matches the text against either the code or the description.
					' Validate mode above checks the code only.
					sql &= " AND (UPPER(bg.BillingGroupCode) like '%" & dbSafeUpperValue & "%' "
					sql &= " OR UPPER(bg.Description) like '%" & dbSafeUpperValue & "%') "
				End If
			End If

			Dim oData As New DBSession()
			oData.Load("user", userKey, False)

			If oData.UseGLCompanies Then
				' Here 0 is a real filter. Because isnull maps a null GL company to 0,
				' glCompanyKey 0 returns only billing groups with no GL company, while the default
				' -1 skips the filter.
				If glCompanyKey >= 0 Then sql &= " AND isnull(bg.GLCompanyKey, 0) = " & glCompanyKey
				If oData.RestrictToGLCompany And searchMode <> "transactions" Then
					sql &= " AND isnull(bg.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") "
				End If
			End If
			sql &= " Order By bg.BillingGroupCode"

			execQuery()

			Return setResponse()

		End Function


		''' <summary>
		''' Lists the currencies of the company's type-10 GL accounts that differ from its
		''' preference currency. These are returned only when the preference has MultiCurrency set.
		''' </summary>
		Public Function currency(ByVal request As com.TheSilentGroup.Fluorine.ASObject) As com.TheSilentGroup.Fluorine.ASObject

			If Not initRequest(request) Then Return response

			' DISTINCT is needed because several GL accounts can share a currency, and each of
			' them would otherwise add a duplicate row.
			sql = "select distinct curr.CurrencyID, curr.Description "
			sql &= "from   tGLAccount gla (nolock) "
			sql &= "inner join tPreference pref (nolock) on gla.CompanyKey = pref.CompanyKey "
			sql &= "inner join tCurrency curr (nolock) on gla.CurrencyID = curr.CurrencyID "
			sql &= "where gla.CompanyKey = " & companyKey & " "
			sql &= "and   gla.AccountType = 10 "
			sql &= "and   gla.CurrencyID is not null "
			sql &= "and   pref.CurrencyID is not null "
			sql &= "and   pref.MultiCurrency = 1 "
			' The company's own preference currency is left out, so only the other currencies in
			' use are offered.
			sql &= "and   gla.CurrencyID <> pref.CurrencyID "
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql &= " AND UPPER(curr.CurrencyID) = '" & dbSafeUpperValue & "' "
				End If
			Else
				If dbSafeUpperValue.Length > 0 Then
					sql &= " AND (UPPER(curr.CurrencyID) like '%" & dbSafeUpperValue & "%' "
					sql &= " OR UPPER(curr.Description) like '%" & dbSafeUpperValue & "%') "
				End If
			End If

			sql &= " Order By curr.CurrencyID"

			execQuery()

			Return setResponse()

		End Function


#End Region

	End Class
End Namespace

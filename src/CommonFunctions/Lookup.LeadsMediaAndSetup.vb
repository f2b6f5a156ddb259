#Region " Imports "

Imports GALTEVIO.Framework.CommonFunctions
Imports com.TheSilentGroup.Fluorine
Imports System.Text.RegularExpressions

#End Region

Namespace CommonFunctions
	Partial Public Class Lookup
		Inherits RemoteObjectHandler

		#Region "Budgets"
		''' <summary>
		''' Lists labor budgets of the current company. With validateInput the typed value must
		''' equal the upper-cased budget name; otherwise it is a substring search. The name filter
		''' is added even when the value is blank, unlike layout, opportunity and deliverable, which
		''' first check value.Trim.
		''' </summary>
		Public Function laborBudget(ByVal request As ASObject) As ASObject
			' Every lookup in this class starts this way: when initRequest fails, the response it
			' prepared goes back unchanged and no SQL is built.
			If Not initRequest(request, True) Then Return response
			
			' activeOnly defaults to False, so inactive rows are included unless the caller asks
			' otherwise.
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			
			sql = "Select lb.LaborBudgetKey, lb.BudgetName FROM tLaborBudget lb (nolock)"
			sql += " WHERE lb.CompanyKey=" & companyKey
			If activeOnly Then sql += " AND lb.Active = 1"
			' This is one single-line If continued onto the next line, so the Else on that line
			' belongs to it. Exactly one of the two name filters is always appended.
			If validateInput Then sql += " AND UPPER(lb.BudgetName) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND UPPER(lb.BudgetName) LIKE '%" & dbSafeUpperValue & "%'"
			sql += " Order By lb.BudgetName"
			
			execQuery
			Return setResponse
		End Function

		#End Region
		''' <summary>
		''' Lists layouts of one entity type for the company. It can optionally leave out one layout
		''' and inactive ones.
		''' </summary>
		Public Function layout(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			' entity defaults to "billing" when not supplied. Its single quotes are doubled before
			' it goes into the literal below.
			Dim entity As String = u.OverrideBlank(parms("entity"), "billing")
			' layoutKeyToRestrict drops one layout from the list. For example, passing 12 returns
			' every other layout of the entity. 0 or a negative value adds no exclusion.
			Dim layoutKeyToRestrict As Long = u.OverrideBlank(parms("layoutKeyToRestrict"), 0L, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			
			sql = "Select LayoutKey, LayoutName from tLayout (nolock) "
			sql += " Where CompanyKey = " & companyKey
			sql += " and Entity = '" & Replace(entity, "'", "''") & "'"
			If validateInput Then
				' A blank value adds no name filter, so the full list for the entity comes back.
				If value.Trim.Length > 0 Then _
				sql += " AND UPPER(LayoutName) = '" & dbSafeUpperValue & "' "
			Else
				If value.Trim.Length > 0 Then _
				sql += " AND UPPER(LayoutName) like '%" & dbSafeUpperValue & "%' "
			End If
			If layoutKeyToRestrict > 0 Then sql += " AND LayoutKey <> " & layoutKeyToRestrict.ToString
			If activeOnly Then sql += " AND Active = 1"
			sql += " Order By LayoutName"
			
			execQuery
			Return setResponse
		End Function
		
		''' <summary>
		''' Lists leads (tUserLead) with a display name built from the person or company. Results
		''' can be narrowed by folder, by owner, by active flag and by the typed value.
		''' </summary>
		Public Function lead(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim useLeadFolders As Boolean = u.OverrideBlank(parms("useLeadFolders"), False, "")
			Dim folders As String = u.OverrideBlank(parms("folders"))
			Dim viewOtherLeadsRight As Boolean = u.OverrideBlank(parms("viewOtherLeadsRight"), False, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			' LeadName uses CompanyName only when first and last name are both null or empty.
			' Otherwise it is the trimmed "First Last". For example, FirstName null and LastName
			' "Smith" gives "Smith". The same expression is repeated for exact validation below,
			' so it compares against the name the user saw.
			sql = "Select CASE WHEN ISNULL(FirstName, '') + ISNULL(LastName, '') = '' " & _
			 "THEN CompanyName ELSE LTRIM(RTRIM(ISNULL(FirstName, '') + ' ' + ISNULL(LastName, ''))) END as LeadName, " & _
			 "UserLeadKey, Phone1, Cell, Email, UserRole, Title, OwnerKey, CMFolderKey " & _
			 "from tUserLead (nolock) Where CompanyKey = " & companyKey
			If useLeadFolders Then
				' Only digits and commas survive before the list is spliced into IN (...). For
				' example, "3, 7;x" becomes "3,7".
				folders = Regex.Replace(folders, "[^0-9,]", "")
				If folders.Length > 0 Then
					' Leads with no folder (null or 0) stay visible next to the listed folders. If
					' nothing survives cleanup, only leads without a folder are returned.
					sql += " AND (ISNULL(CMFolderKey, 0) = 0 OR CMFolderKey in (" & folders & "))"
				Else
					sql += " AND ISNULL(CMFolderKey, 0) = 0"
				End If
			End If
			' Without viewOtherLeadsRight, only leads owned by the current user are returned.
			If Not viewOtherLeadsRight Then sql += " AND OwnerKey = " & userKey
			If activeOnly Then sql += " AND Active = 1"
			If validateInput Then
				sql += " AND UPPER(CASE WHEN ISNULL(FirstName, '') + ISNULL(LastName, '') = '' THEN CompanyName " & _
				 "ELSE LTRIM(RTRIM(ISNULL(FirstName, '') + ' ' + ISNULL(LastName, ''))) END) = '" & dbSafeUpperValue & "' " 
			Else
				' The substring search matches either the "First Last" text or CompanyName. ORDER
				' BY is added only in this branch, so exact validation returns rows in no set
				' order.
				sql += " AND (UPPER(ISNULL(FirstName, '') + ' ' + ISNULL(LastName, '')) like '%" & dbSafeUpperValue & "%' "
				sql += " OR UPPER(CompanyName) like '%" & dbSafeUpperValue & "%' )"
				sql += " Order By FirstName, LastName, CompanyName"
			End If
			
			execQuery
			Return setResponse
		End Function
		#Region "Media"
		''' <summary>
		''' Lists media estimates with optional client and GL company filters. It also applies the
		''' user's GL company access when the user's settings call for it.
		''' </summary>
		Public Function mediaEstimate(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			' -1 is the "no filter" marker for clientKey and glCompanyKey. 0 is a real value here
			' and filters on ClientKey = 0.
			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), -1L, "")
			Dim glCompanyKey As Long = u.OverrideBlank(parms("glCompanyKey"), -1L, "")
			Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")

			sql = "Select me.MediaEstimateKey, me.EstimateID, me.EstimateName FROM tMediaEstimate me (nolock)"
			sql += " WHERE me.CompanyKey=" & companyKey
			If activeOnly Then sql += " AND me.Active = 1"
			If clientKey <> -1 Then sql += " AND me.ClientKey = " & clientKey
			
			' A fresh DBSession is loaded for the current user. The GL company filters below are
			' added only when its UseGLCompanies is set.
			Dim db As New DBSession()
			db.Load("user", userKey, False)
			If db.UseGLCompanies Then
				' isnull maps estimates without a GL company to 0, so passing glCompanyKey 0
				' selects exactly those.
				If glCompanyKey <> -1 Then _
				sql += " AND isnull(me.GLCompanyKey, 0) = " & glCompanyKey

				' restrictToGLCompany runs its own query. When it returns True, estimates are
				' limited to GL companies in the user's access list, except in "transactions"
				' mode. An estimate with no GL company passes only if 0 is in that list.
				If restrictToGLCompany() And searchMode <> "transactions" Then
					sql += " AND isnull(me.GLCompanyKey, 0) in (select GLCompanyKey " & _
					 "from tUserGLCompanyAccess (nolock) where UserKey =" & userKey & ") "
				End If
			End If
			
			If validateInput Then sql += " AND UPPER(me.EstimateID) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(me.EstimateID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(me.EstimateName) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By me.EstimateID"
			
			execQuery
			Return setResponse
		End Function

		Public Function mediaMarket(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "Select mm.MediaMarketKey, mm.MarketID, mm.MarketName FROM tMediaMarket mm (nolock)"
			sql += " WHERE mm.CompanyKey=" & companyKey
			' poKind defaults to 0, which adds no kind filter. A positive kind keeps matching
			' markets plus markets whose POKind is null. The Long value is narrowed to Int16.
			Dim poKind As Int16 = u.OverrideBlank(parms("poKind"), 0L, "")
			If poKind > 0 Then sql += " AND (mm.POKind = " & poKind & " or " & _
			 "mm.POKind is null )"

			If activeOnly Then sql += " AND mm.Active = 1"
			
			If validateInput Then sql += " AND UPPER(mm.MarketID) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(mm.MarketID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(mm.MarketName) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By mm.MarketID"
			
			execQuery
			Return setResponse
		End Function
		Public Function mediaDayPart(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "Select MediaDayPartKey, DayPartID, Description FROM tMediaDayPart (nolock)"
			sql += " WHERE CompanyKey=" & companyKey
			' Unlike mediaMarket, poKind defaults to 1, so a kind filter applies unless the caller
			' passes 0 or less. Rows with a null POKind are not included.
			Dim poKind As Int16 = u.OverrideBlank(parms("poKind"), 1L, "")
			If poKind > 0 Then sql += " AND POKind = " & poKind

			If activeOnly Then sql += " AND Active = 1"
			
			If validateInput Then sql += " AND UPPER(DayPartID) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(DayPartID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(Description) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By DayPartID"
			execQuery
			Return setResponse
		End Function
		Public Function mediaDemo(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "Select MediaDemographicKey, DemographicID, DemographicName FROM tMediaDemographic (nolock)"
			sql += " WHERE CompanyKey=" & companyKey
			' Same poKind rule as mediaDayPart: default 1, exact match, no null fallback.
			Dim poKind As Int16 = u.OverrideBlank(parms("poKind"), 1L, "")
			If poKind > 0 Then sql += " AND POKind = " & poKind

			If activeOnly Then sql += " AND Active = 1"
			
			If validateInput Then sql += " AND UPPER(DemographicID) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(DemographicID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(DemographicName) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By DemographicID"
			
			execQuery
			Return setResponse
		End Function
		''' <summary>
		''' Lists media affiliates for the company, matched by ID or name.
		''' </summary>
		Public Function mediaAffiliate(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "Select mm.MediaAffiliateKey, mm.AffiliateID, mm.AffiliateName FROM tMediaAffiliate mm (nolock)"
			sql += " WHERE mm.CompanyKey=" & companyKey

			If activeOnly Then sql += " AND mm.Active = 1"
			
			If validateInput Then sql += " AND UPPER(mm.AffiliateID) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(mm.AffiliateID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(mm.AffiliateName) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By mm.AffiliateID"
			
			execQuery
			Return setResponse
		End Function
		Public Function mediaDays(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			' The Days column is compared as upper-cased text and is searched together with
			' Description.
			sql = "Select md.MediaDayKey, md.Days, md.Description FROM tMediaDays md (nolock)"
			sql += " WHERE md.CompanyKey=" & companyKey
			If activeOnly Then sql += " AND md.Active = 1"
			
			If validateInput Then sql += " AND UPPER(md.Days) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(md.Days) LIKE '%" & dbSafeUpperValue & "%' or UPPER(md.Description) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By md.Days"
			
			execQuery
			Return setResponse
		End Function
		#End Region
		
		''' <summary>
		''' Lists opportunities (tLead rows) with status, stage and contact company. Results can be
		''' filtered by folder, typed value, company, account manager and active status.
		''' </summary>
		Public Function opportunity(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim useOppFolders As Boolean = u.OverrideBlank(parms("useOppFolders"), False, "")
			Dim folders As String = u.OverrideBlank(parms("folders"))
			Dim requireCompany As Boolean = u.OverrideBlank(parms("requireCompany"), False, "")
			Dim restrictCompanyKey As Long = u.OverrideBlank(parms("restrictCompanyKey"), 0L, "")
			Dim viewOtherOppRight As Boolean = u.OverrideBlank(parms("viewOtherOppRight"), False, "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			' Subject is returned twice, the second time under the alias OpportunitySubject.
			sql = "Select LeadKey, Subject, Subject as OpportunitySubject, " & _
			 "SaleAmount, lg.LeadStageName, ls.LeadStatusName, " & _
			 "l.ContactCompanyKey, c.CompanyName, l.LeadID "
			' CompanyID shows the customer ID, falling back to the vendor ID when it is null.
			sql += " , isnull(CustomerID, VendorID) as CompanyID "
			sql += " from tLead l (nolock) "
			' The inner joins drop leads lacking a status or a contact company. The stage join is
			' outer, so leads without a stage come back with a null LeadStageName.
			sql += " inner join tLeadStatus ls (nolock) on l.LeadStatusKey = ls.LeadStatusKey "
			sql += " left outer join tLeadStage lg (nolock) on l.LeadStageKey = lg.LeadStageKey "
			sql += " inner join tCompany c (nolock) on l.ContactCompanyKey = c.CompanyKey"
			sql += " Where l.CompanyKey = " & companyKey
			If useOppFolders Then
				folders = Regex.Replace(folders, "[^0-9,]", "")
				If folders.Length > 0 Then
					' As in lead, leads without a folder (null or 0) are always kept alongside the
					' cleaned folder list.
					sql += " AND (ISNULL(l.CMFolderKey, 0) = 0 OR l.CMFolderKey in (" & _
					 folders & "))"
				Else
					sql += " AND ISNULL(l.CMFolderKey, 0) = 0"
				End If
			End If
			If validateInput Then
				If value.Trim.Length > 0 Then
					sql += " AND (UPPER(Subject) = '" & dbSafeUpperValue & "' "
					sql += " OR UPPER(LeadID) ='" & dbSafeUpperValue & "') "
				End If
			Else
				If value.Trim.Length > 0 Then
					sql += " AND (UPPER(Subject) like '%" & dbSafeUpperValue & "%' "
					sql += " OR UPPER(CompanyName) like '%" & dbSafeUpperValue & "%' "
					sql += " OR UPPER(LeadID) like '%" & dbSafeUpperValue & "%') "
				End If
			End If
			' requireCompany always adds the company filter, even when restrictCompanyKey is 0,
			' which gives ContactCompanyKey = 0. Without requireCompany, only a positive key
			' filters.
			If requireCompany Then
				sql += " AND l.ContactCompanyKey = " & restrictCompanyKey
			ElseIf restrictCompanyKey > 0 Then
				sql += " AND l.ContactCompanyKey = " & restrictCompanyKey
			End If
			' Without viewOtherOppRight, only opportunities whose account manager is the current
			' user are returned.
			If Not viewOtherOppRight Then sql += " AND l.AccountManagerKey = " & userKey
			' activeOnly checks the Active flag of the lead's status, not a flag on the lead
			' itself.
			If activeOnly Then sql += " AND ls.Active = 1"
			sql += " Order By l.Subject"

			execQuery
			Return setResponse
		End Function
		
		''' <summary>
		''' Lists review deliverables of one project, matched by deliverable name.
		''' </summary>
		Public Function deliverable(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response

			' activeOnly defaults to True here and means "not completed". A null Completed counts
			' as not completed.
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), True, "")
			Dim projectKey As Long = u.OverrideBlank(parms("restrictProjectKey"), 0L, "")

			sql = "Select ReviewDeliverableKey, DeliverableName from tReviewDeliverable r (nolock) "
			sql += " Where r.CompanyKey = " & companyKey
			' The project filter is always applied. Without restrictProjectKey it becomes
			' ProjectKey = 0.
			sql += " and r.ProjectKey = " & projectKey
			If activeOnly Then sql += " and ISNULL(r.Completed, 0) = 0"

			If validateInput Then
				If value.Trim.Length > 0 Then
					sql += " AND UPPER(DeliverableName) = '" & dbSafeUpperValue & "' "
				End If
			Else
				If value.Trim.Length > 0 Then
					sql += " AND UPPER(DeliverableName) like '%" & dbSafeUpperValue & "%' "
				End If
			End If
			sql += " Order By r.DeliverableName"
			execQuery
			Return setResponse()
		End Function
		
		Public Function projectRequest(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim lookupMode As String = u.OverrideBlank(parms("lookupMode"))
			Dim clientKey As Long = u.OverrideBlank(parms("clientKey"), 0L, "")
			' Type-ahead lookups are capped at 25 rows. A lookup button click or exact validation
			' gets the full list. For example, lookupMode "" with validateInput False builds
			' "Select top 25".
			If lookupMode = "lookupButtonClick" Or validateInput Then sql = "Select " Else sql = "Select top 25 "
			sql += "r.RequestKey, r.RequestID, c.CompanyName, c.CustomerID, r.RequestedBy, " & _
			 "r.DateAdded, rd.RequestName, r.Subject "
			sql += " from tRequest r (nolock) inner join tCompany c (nolock) " & _
			 "on r.ClientKey = c.CompanyKey "
			sql += " left outer join tRequestDef rd (nolock) " & _
			 "on r.RequestDefKey = rd.RequestDefKey "
			sql += " Where r.CompanyKey = " & companyKey
			If validateInput Then
				If value.Trim.Length > 0 Then sql += " AND UPPER(RequestID) = '" & dbSafeUpperValue & "' "
			Else
				If value.Trim.Length > 0 Then sql += " AND UPPER(RequestID) like '%" & dbSafeUpperValue & "%' "
			End If
			' Only a positive clientKey narrows to that client's requests.
			If clientKey > 0 Then sql += " AND r.ClientKey = " & clientKey
			sql += " Order By RequestID"

			execQuery
			Return setResponse
		End Function
		
		Public Function salesTax(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")

			sql = "Select st.SalesTaxKey, st.SalesTaxID, st.SalesTaxName, st.TaxRate FROM tSalesTax st (nolock)"
			sql += " WHERE st.CompanyKey=" & companyKey
			If activeOnly Then sql += " AND st.Active = 1"
			
			If validateInput Then sql += " AND UPPER(st.SalesTaxID) = '" & dbSafeUpperValue & "'" _
			Else sql += " AND (UPPER(st.SalesTaxID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(st.SalesTaxName) LIKE '%" & dbSafeUpperValue & "%')"
			
			sql += " Order By st.SalesTaxID"
			
			execQuery
			Return setResponse
		End Function

		''' <summary>
		''' Returns all standard texts of one type for the company. The typed value and
		''' validateInput are not used. textType defaults to blank, which then matches only rows
		''' whose Type is blank.
		''' </summary>
		Public Function standardText(ByVal request As ASObject) As ASObject
			If Not initRequest(request, True) Then Return response
			
			Dim textType As String = u.OverrideBlank(parms("textType"), "")
			Dim activeOnly As Boolean = u.OverrideBlank(parms("activeOnly"), False, "")
			
			sql = "SELECT StandardTextKey, TextName FROM tStandardText (nolock) "
			sql += " Where CompanyKey = " & companyKey
			sql += " and Type = '" & Replace(textType, "'", "''") & "'"
			If activeOnly Then sql += " AND Active = 1"
			sql += " Order By TextName"

			execQuery
			Return setResponse
		End Function
	End Class
End Namespace

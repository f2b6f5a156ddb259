Imports com.TheSilentGroup.Fluorine
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports GALTEVIO.Framework.CommonFunctions.NetFramework
Namespace CommonFunctions
    Partial Public Class Lookup
        Inherits RemoteObjectHandler

        Dim sql As String = ""
        Dim validateInput As Boolean = False
        Dim value As String = ""

        ''' <summary>
        ''' Extends the base request setup by reading the two lookup fields. It returns False before
        ''' touching them when the base check fails, and callers must stop on False. With no
        ''' arguments it asks the base for ticket validation but not client-login validation.
        ''' </summary>
        Public Overrides Function initRequest(request As ASObject, Optional validateTicket As Boolean = True,
                                     Optional validateClientLogin As Boolean = False) As Boolean
            If Not MyBase.initRequest(request, validateTicket, validateClientLogin) Then Return False

            validateInput = u.OverrideBlank(parms("validateInput"), False)
            value = u.OverrideBlank(parms("value"))

            Return True
        End Function
        ''' <summary>
        ''' Runs whatever text is in the sql field as a plain-text command and hands the resulting
        ''' table to addTable under the name "table". A lookup must finish building sql before
        ''' calling this, because this method takes no query argument.
        ''' </summary>
        Private Sub execQuery()
            d.RemoveParameters()
            addTable(d.ExecuteDataTable(CommandType.Text, sql), "table")
        End Sub

        ''' <summary>
        ''' The search value passed through DBSafe and then upper-cased, for comparisons against
        ''' UPPER(...) columns. For example, a value of "ab-" is compared as "AB-". It is
        ''' re-evaluated on every read, so the many uses below each recompute it from the current
        ''' value.
        ''' </summary>
        Private ReadOnly Property dbSafeUpperValue As String
            Get
                Return u.DBSafe(value).ToUpper()
            End Get
        End Property
        ''' <summary>
        ''' Project lookup that builds one UNION of two SELECTs with the same column list. The first
        ''' half returns company projects, optionally only those assigned to userRowKey. The second
        ''' half adds every project with AnyoneChargeTime = 1, with no assignment join. UNION also
        ''' drops duplicate rows, so a project meeting both halves appears once. Both halves get
        ''' client, GL company, product, campaign, status and text filters. The combined rows are
        ''' sorted and run through execQuery.
        ''' </summary>
        Public Function project(request As ASObject) As ASObject

            ' Returns the response as it stands when setup fails, so no SQL is built or run.
            If Not initRequest(request) Then Return response

            ' Only one of these two flags is read, chosen by accountingTypeLookup below.
            Dim prjChargeAny As Boolean = u.OverrideBlank(parms("prjChargeAny"), False)
            Dim prjAccessAny As Boolean = u.OverrideBlank(parms("prjAccessAny"), False)
            Dim restrictToAssigned As Boolean = True

            Dim accountingTypeLookup As Boolean = u.OverrideBlank(parms("accountingTypeLookup"), False)
            Dim restrictToAssignedOverride As Boolean = u.OverrideBlank(parms("restrictToAssigned"), False)
            ' Selects one status filter from 1 to 7 in the Select Case blocks below. 0 or any
            ' other value adds no status filter. Value 5 also turns the tProjectStatus join into a
            ' left outer join.
            Dim activeOption As Integer = u.OverrideBlank(parms("activeOption"), 0L)
            ' A value of -1 in these keys means no filter on that field. A value of 0 is a real
            ' value: clientKey 0 matches projects whose ClientKey is 0.
            Dim clientKey As Int64 = u.OverrideBlank(parms("clientKey"), -1L)
            ' The user whose assignments and GL company access limit the first half. It is
            ' compared with userKey nowhere, so it may differ from the caller.
            Dim userRowKey As Int64 = u.OverrideBlank(parms("userRowKey"), userKey)

            Dim headerGLCompanyKey As Int64 = u.OverrideBlank(parms("headerGLCompanyKey"), -1L)
            Dim detailGLCompanyKey As Int64 = u.OverrideBlank(parms("detailGLCompanyKey"), -1L)
            Dim clientProductKey As Int64 = u.OverrideBlank(parms("clientProductKey"), -1L)
            Dim campaignKey As Int64 = u.OverrideBlank(parms("campaignKey"), -1L)
            ' Only compared with "transactions". Any other text lets the GL company access clause
            ' be added when assignment restriction is off.
            Dim searchMode As String = u.OverrideBlank(parms("searchMode"), "reports")
            ' These two flags add columns and joins to both halves in the same order, keeping the
            ' UNION column lists aligned. updateBilling also removes nonbillable projects in both
            ' halves.
            Dim updateCampaign As Boolean = u.OverrideBlank(parms("updateCampaign"), False)
            Dim updateBilling As Boolean = u.OverrideBlank(parms("updateBilling"), False)
            Dim row As DataRow
            Dim f As New Functions
            ' The preferences are loaded here so that r.Pref("ShowICTSetup") can be read while
            ' building the GL company clause.
            Dim r As New Rights(userKey, companyKey, True)
            r.loadPreferences(companyKey)

            ' accountingTypeLookup picks which flag governs: prjChargeAny for accounting lookups,
            ' prjAccessAny otherwise. A True flag lifts the assignment restriction.
            If accountingTypeLookup Then
                If prjChargeAny Then
                    restrictToAssigned = False
                Else
                    restrictToAssigned = True 'yes, same as default
                End If
            Else
                If prjAccessAny Then
                    restrictToAssigned = False
                Else
                    restrictToAssigned = True
                End If
            End If
            ' The override can only turn restriction off, never on. For example, with
            ' accountingTypeLookup True, prjChargeAny False and the restrictToAssigned parameter
            ' False, restrictToAssigned ends False. It stays True only when the chosen any-flag is
            ' False and the parameter is True.
            If Not restrictToAssignedOverride Then restrictToAssigned = False

            sql = "Select p.ProjectKey, p.ProjectNumber, p.ProjectName, p.ProjectNumber + ' ' + p.ProjectName as ProjectFullName, p.NonBillable " & vbCrLf
            sql &= " , p.ClientKey, c.CustomerID, c.CompanyName as ClientName, c.PrimaryContact as PrimaryContactKey, u.UserFullName as PrimaryContactName " & vbCrLf
            sql &= " , c.LayoutKey, l.LayoutName, ISNULL(c.BillingAddressKey, c.DefaultAddressKey) as AddressKey, addr.AddressName " & vbCrLf
            sql &= " , glc.GLCompanyID, glc.GLCompanyName " & vbCrLf
            sql &= " , o.OfficeKey, o.OfficeID, o.OfficeName " & vbCrLf
            sql &= " , cla.ClassKey, cla.ClassID, cla.ClassName, ps.ProjectStatusKey, ps.ProjectStatus, pt.ProjectTypeKey, pt.ProjectTypeName " & vbCrLf
            If updateCampaign Then
                sql &= " ,camp.CampaignKey, camp.CampaignID, camp.CampaignName, ISNULL(camp.CampaignID, '') + '-' + ISNULL(camp.CampaignName, '') AS CampaignFullName" & vbCrLf
            End If
            If updateBilling Then
                sql &= ", p.BillingMethod, CASE p.BillingMethod WHEN 1 THEN 'Time and Materials' WHEN 2 THEN 'Fixed Fee' WHEN 3 THEN 'Retainer' ELSE '' END AS BillingMethodName "
                sql &= ", p.BillingGroupKey, bg.BillingGroupCode, bg.Description AS BillingGroupName" & vbCrLf
            End If
            sql &= " FROM tProject p (nolock) " & vbCrLf
            ' This join and the a.UserKey condition below are added under the same flag; one
            ' without the other would fail or return unrelated rows. The alias a means tAssignment
            ' here, which is why this half names the address join addr.
            If restrictToAssigned Then

                sql &= " inner join tAssignment a (nolock) on p.ProjectKey = a.ProjectKey" & vbCrLf

            End If

            sql &= " left outer join tGLCompany glc (nolock) on p.GLCompanyKey = glc.GLCompanyKey" & vbCrLf
            sql &= " left outer join tCompany c (nolock) on p.ClientKey = c.CompanyKey" & vbCrLf
            sql &= " left outer join tOffice o (nolock) on p.OfficeKey = o.OfficeKey" & vbCrLf
            sql &= " left outer join tClass cla (nolock) on p.ClassKey = cla.ClassKey" & vbCrLf
            sql &= " left outer join vUserName u on u.UserKey = c.PrimaryContact" & vbCrLf
            sql &= " left outer join tAddress addr on ISNULL(c.BillingAddressKey, c.DefaultAddressKey) = addr.AddressKey" & vbCrLf
            sql &= " left outer join tLayout l on c.LayoutKey = l.LayoutKey" & vbCrLf
            If updateCampaign Then
                sql &= " left outer join tCampaign camp (nolock) on p.CampaignKey = camp.CampaignKey" & vbCrLf
            End If
            If updateBilling Then
                sql &= " left outer join tBillingGroup bg (nolock) on p.BillingGroupKey = bg.BillingGroupKey" & vbCrLf
            End If
            ' Under option 5 a left join keeps template projects even when their status key has no
            ' tProjectStatus row. Every other option uses an inner join, which drops such
            ' projects.
            If activeOption = 5 Then ''templates only
                sql &= " left outer join tProjectStatus ps (nolock) on p.ProjectStatusKey = ps.ProjectStatusKey" & vbCrLf
            Else
                sql &= " inner join tProjectStatus ps (nolock) on p.ProjectStatusKey = ps.ProjectStatusKey" & vbCrLf
            End If
            sql &= " left outer join tProjectType pt (nolock) on p.ProjectTypeKey = pt.ProjectTypeKey" & vbCrLf
            ' Every row is limited to the caller's company. All later conditions are appended with
            ' AND.
            sql &= " WHERE p.CompanyKey=" & companyKey

            If restrictToAssigned Then
                sql &= " AND a.UserKey = " & userRowKey & vbCrLf
            End If

            If updateBilling Then
                sql &= " AND ISNULL(p.NonBillable, 0) = 0" & vbCrLf
            End If

            ' clientKey 0 matches only ClientKey = 0. A positive key widens the match to the whole
            ' family under one parent. If the client row has ParentCompanyKey 5, the match is
            ' CompanyKey = 5 or ParentCompanyKey = 5, which includes siblings. If it has no
            ' parent, the match is the client itself and its children.
            If clientKey <> -1 Then
                If clientKey = 0 Then
                    sql &= " AND p.ClientKey = " & clientKey & vbCrLf
                Else
                    row = f.GetCompanyRow(clientKey)
                    If u.OverrideNull(row("ParentCompanyKey"), 0L) > 0 Then
                        sql &= " AND p.ClientKey in (Select CompanyKey from tCompany (nolock) Where CompanyKey = " & row("ParentCompanyKey") & " or ParentCompanyKey = " & row("ParentCompanyKey") & ")"
                    Else
                        sql &= " AND p.ClientKey in (Select CompanyKey from tCompany (nolock) Where CompanyKey = " & clientKey & " or ParentCompanyKey = " & clientKey & ")"
                    End If
                    sql &= vbCrLf
                End If

            End If

            ' GL company filters apply only when the company's UseGLCompany preference is nonzero.
            If u.OverrideNull(f.GetPreference(companyKey, "UseGLCompany"), 0L) Then
                ' isnull maps projects with no GL company to 0, so a passed key of 0 selects them.
                ' Example: header 3 and detail -1 gives = 3; header 3 and detail 3 gives = 3;
                ' header 3 and detail 7 gives in (3,7).
                If headerGLCompanyKey <> -1 Or detailGLCompanyKey <> -1 Then
                    If headerGLCompanyKey = -1 Then
                        sql &= " AND isnull(p.GLCompanyKey, 0) = " & detailGLCompanyKey & vbCrLf
                    ElseIf detailGLCompanyKey = -1 Then
                        sql &= " AND isnull(p.GLCompanyKey, 0) = " & headerGLCompanyKey & vbCrLf
                    Else
                        'we have two different gl companies being passed in for refining the result set. but, if they are   the same, we can optimize a bit on the sql
                        If headerGLCompanyKey = detailGLCompanyKey Then
                            sql &= " AND isnull(p.GLCompanyKey, 0) = " & headerGLCompanyKey & vbCrLf
                        Else
                            sql &= " AND isnull(p.GLCompanyKey, 0) in (" & headerGLCompanyKey & "," & detailGLCompanyKey & ")" & vbCrLf
                        End If
                    End If
                End If

                ' The access clause is added only when restrictToGLCompany() is true, assignment
                ' restriction is off and searchMode is not "transactions". With restrictToAssigned
                ' on, rows are already limited to the user's assignments.
                If restrictToGLCompany() Then
                    If Not restrictToAssigned And searchMode <> "transactions" Then
                        ' When ShowICTSetup is 1, a project also qualifies if the user's own GL
                        ' company appears in that project's tProjectTemplateGLCompanyAccess rows.
                        If u.OverrideBlank(r.Pref("ShowICTSetup"), 0L) = 1 Then
                            'user doesn't need access to gl company of project, 
                            'only the projecttemplateglcompanyaccess join tuglcompanyaccess 
                            'needs to exist. this virtually bypasses the need for tUserGLCompanyAccess records for the  clients owner.
                            'this code is not being called when charging time, only when running reports.
                            'when charging time, we want to check speciifically if the gl account is valid to charge to the user - via tUserGLCompanyAccess

                            sql &= " AND (isnull(p.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey = " & userRowKey & ") " & vbCrLf
                            sql &= "   Or EXISTS (SELECT GLCompanyKey FROM tUser (NOLOCK) WHERE UserKey = " & userRowKey & " And isnull(GLCompanyKey, 0) IN (SELECT GLCompanyKey FROM tProjectTemplateGLCompanyAccess (nolock) WHERE CompanyKey = p.CompanyKey And ProjectKey = p.ProjectKey))) " & vbCrLf

                        Else
                            sql &= " AND isnull(p.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey = " & userRowKey & ") " & vbCrLf
                        End If
                    End If
                End If

            End If

            ' A value of 0 matches projects with no product, through ISNULL.
            If clientProductKey <> -1 Then
                sql &= " And ISNULL(p.ClientProductKey, 0) = " & clientProductKey & vbCrLf
            End If

            ' In this half only positive campaign keys filter, so 0 adds no condition here. The
            ' second half filters on any value other than -1.
            If campaignKey > 0 Then
                sql &= " And p.CampaignKey = " & campaignKey & vbCrLf
            End If

            ' Status options: 1 active non-templates, 2 open non-templates, 3 open with
            ' time-active status, 4 open with expense-active status, 5 templates whose
            ' TemplateActive is 1 or null, 6 open with both time- and expense-active status, 7
            ' anything not a template.
            Select Case activeOption
                Case 2
                    sql &= " And p.Closed = 0 And ISNULL(p.Template, 0) = 0" & vbCrLf
                Case 1
                    sql &= " And p.Active = 1 And ISNULL(p.Template, 0) = 0" & vbCrLf
                Case 3
                    sql &= " And ps.TimeActive = 1 And p.Closed = 0" & vbCrLf
                Case 4
                    sql &= " And ps.ExpenseActive = 1 And p.Closed = 0" & vbCrLf
                Case 5
                    sql &= " And Template = 1 And ISNULL(TemplateActive, 1) = 1" & vbCrLf
                Case 6
                    sql &= " And ps.TimeActive = 1 And ps.ExpenseActive = 1 And p.Closed = 0" & vbCrLf
                Case 7 'any expret for templates
                    sql &= " And ISNULL(p.Template, 0) != 1" & vbCrLf
            End Select

            ' A value ending in "-" (which includes "--") is compared to the raw columns.
            ' Otherwise "--" is stripped from the columns first, so a search for "AB" matches
            ' project number "A--B".
            If value.EndsWith("--") Or value.EndsWith("-") Then
                ' validateInput demands exact equality on project number only. Otherwise the value
                ' may appear anywhere in the project number, project name, customer ID or company
                ' name.
                If validateInput Then
                    sql &= " And UPPER(p.ProjectNumber) = '" & dbSafeUpperValue & "'" & vbCrLf
                Else
                    sql &= " AND (UPPER(p.ProjectNumber) LIKE '%" & dbSafeUpperValue & "%' or UPPER(p.ProjectName) LIKE '%" & dbSafeUpperValue & "%'" & vbCrLf
                    sql &= " or UPPER(c.CustomerID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')" & vbCrLf
                End If
            Else
                If validateInput Then
                    sql &= " AND REPLACE(UPPER(p.ProjectNumber), '--', '') = '" & dbSafeUpperValue & "'" & vbCrLf
                Else
                    sql &= " AND (REPLACE(UPPER(p.ProjectNumber), '--', '') LIKE '%" & dbSafeUpperValue & "%' or REPLACE(UPPER(p.ProjectName), '--', '') LIKE '%" & dbSafeUpperValue & "%'" & vbCrLf
                    sql &= " or REPLACE(UPPER(c.CustomerID), '--', '') LIKE '%" & dbSafeUpperValue & "%' or REPLACE(UPPER(c.CompanyName), '--', '') LIKE '%" & dbSafeUpperValue & "%')" & vbCrLf
                End If
            End If

            ' The second half has no assignment join, so AnyoneChargeTime projects reach any user.
            ' Its columns must match the first half in count, order and type for the UNION to run.
            sql &= "UNION" & vbCrLf
            sql &= "Select p.ProjectKey, p.ProjectNumber, p.ProjectName, p.ProjectNumber + ' ' + p.ProjectName as ProjectFullName, p.NonBillable " & vbCrLf
            sql &= " , p.ClientKey, c.CustomerID, c.CompanyName as ClientName, c.PrimaryContact as PrimaryContactKey, u.UserFullName as PrimaryContactName " & vbCrLf
            ' In this half the alias a is tAddress, because no tAssignment join exists here.
            sql &= " , c.LayoutKey, l.LayoutName, ISNULL(c.BillingAddressKey, c.DefaultAddressKey) as AddressKey, a.AddressName " & vbCrLf

            sql &= " , glc.GLCompanyID, glc.GLCompanyName " & vbCrLf
            sql &= " , o.OfficeKey, o.OfficeID, o.OfficeName " & vbCrLf
            sql &= " , cla.ClassKey, cla.ClassID, cla.ClassName, ps.ProjectStatusKey, ps.ProjectStatus, pt.ProjectTypeKey, pt.ProjectTypeName " & vbCrLf
            If updateCampaign Then
                sql &= " ,camp.CampaignKey, camp.CampaignID, camp.CampaignName, ISNULL(camp.CampaignID, '') + '-' + ISNULL(camp.CampaignName, '') AS CampaignFullName" & vbCrLf
            End If
            If updateBilling Then
                sql &= ", p.BillingMethod, CASE p.BillingMethod WHEN 1 THEN 'Time and Materials' WHEN 2 THEN 'Fixed Fee' WHEN 3 THEN 'Retainer' ELSE '' END AS BillingMethodName "
                sql &= ", p.BillingGroupKey, bg.BillingGroupCode, bg.Description AS BillingGroupName" & vbCrLf
            End If
            sql &= " FROM tProject p (nolock) " & vbCrLf
            sql &= " left outer join tGLCompany glc (nolock) on p.GLCompanyKey = glc.GLCompanyKey" & vbCrLf
            sql &= " left outer join tCompany c (nolock) on p.ClientKey = c.CompanyKey" & vbCrLf
            sql &= " left outer join tOffice o (nolock) on p.OfficeKey = o.OfficeKey" & vbCrLf
            sql &= " left outer join tClass cla (nolock) on p.ClassKey = cla.ClassKey" & vbCrLf
            sql &= " left outer join vUserName u on u.UserKey = c.PrimaryContact" & vbCrLf
            sql &= " left outer join tAddress a on ISNULL(c.BillingAddressKey, c.DefaultAddressKey) = a.AddressKey" & vbCrLf
            sql &= " left outer join tLayout l on c.LayoutKey = l.LayoutKey" & vbCrLf
            If updateCampaign Then
                sql &= " left outer join tCampaign camp (nolock) on p.CampaignKey = camp.CampaignKey" & vbCrLf
            End If
            If updateBilling Then
                sql &= " left outer join tBillingGroup bg (nolock) on p.BillingGroupKey = bg.BillingGroupKey" & vbCrLf
            End If
            If activeOption = 5 Then ''templates only
                sql &= " left outer join tProjectStatus ps (nolock) on p.ProjectStatusKey = ps.ProjectStatusKey" & vbCrLf
            Else
                sql &= " inner join tProjectStatus ps (nolock) on p.ProjectStatusKey = ps.ProjectStatusKey" & vbCrLf
            End If
            sql &= " left outer join tProjectType pt (nolock) on p.ProjectTypeKey = pt.ProjectTypeKey" & vbCrLf
            ' Replaces the assignment condition of the first half with AnyoneChargeTime = 1.
            sql &= " WHERE p.CompanyKey=" & companyKey & " AND p.AnyoneChargeTime = 1"

            ' Same GL company logic as the first half, written as one ElseIf chain; the outcomes
            ' match case by case.
            If u.OverrideNull(f.GetPreference(companyKey, "UseGLCompany"), 0L) Then
                If headerGLCompanyKey <> -1 Or detailGLCompanyKey <> -1 Then
                    If headerGLCompanyKey = -1 Then
                        sql &= " AND isnull(p.GLCompanyKey, 0) = " & detailGLCompanyKey & vbCrLf
                    ElseIf detailGLCompanyKey = -1 Then
                        sql &= " AND isnull(p.GLCompanyKey, 0) = " & headerGLCompanyKey & vbCrLf
                    ElseIf headerGLCompanyKey = detailGLCompanyKey Then
                        sql &= " AND isnull(p.GLCompanyKey, 0) = " & headerGLCompanyKey & vbCrLf
                    Else
                        sql &= " AND isnull(p.GLCompanyKey, 0) in (" & headerGLCompanyKey & "," & detailGLCompanyKey & ")" & vbCrLf
                    End If
                End If

                If restrictToGLCompany() Then
                    ' restrictToAssigned still comes from the flags above, even though this half
                    ' has no assignment join.
                    If Not restrictToAssigned And searchMode <> "transactions" Then
                        If u.OverrideBlank(r.Pref("ShowICTSetup"), 0L) = 1 Then
                            sql &= " AND (isnull(p.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey = " & userRowKey & ") " & vbCrLf
                            sql &= "   Or EXISTS (SELECT GLCompanyKey FROM tUser (NOLOCK) WHERE UserKey = " & userRowKey & " And isnull(GLCompanyKey, 0) IN (SELECT GLCompanyKey FROM tProjectTemplateGLCompanyAccess (nolock) WHERE CompanyKey = p.CompanyKey And ProjectKey = p.ProjectKey))) " & vbCrLf
                        Else
                            sql &= " AND isnull(p.GLCompanyKey, 0) in (select GLCompanyKey from tUserGLCompanyAccess (nolock) where UserKey = " & userRowKey & ") " & vbCrLf
                        End If
                    End If
                End If
            End If

            If updateBilling Then
                sql &= " AND ISNULL(p.NonBillable, 0) = 0" & vbCrLf
            End If

            ' Same client and parent-family rule as the first half, using a second lookup of the
            ' company row.
            If clientKey <> -1 Then
                If clientKey = 0 Then
                    sql &= " AND p.ClientKey = " & clientKey & vbCrLf
                Else
                    row = f.GetCompanyRow(clientKey)
                    If u.OverrideNull(row("ParentCompanyKey"), 0L) > 0 Then
                        sql &= " AND p.ClientKey in (Select CompanyKey from tCompany (nolock) Where CompanyKey = " & row("ParentCompanyKey") & " or ParentCompanyKey = " & row("ParentCompanyKey") & ")"
                    Else
                        sql &= " AND p.ClientKey in (Select CompanyKey from tCompany (nolock) Where CompanyKey = " & clientKey & " or ParentCompanyKey = " & clientKey & ")"
                    End If
                    sql &= vbCrLf
                End If
            End If
            ' A value of 0 matches projects with no product, as in the first half.
            If clientProductKey <> -1 Then
                sql &= " AND ISNULL(p.ClientProductKey, 0) = " & clientProductKey & vbCrLf
            End If

            ' Here campaignKey 0 adds a filter, matching projects whose CampaignKey is null or 0.
            If campaignKey <> -1 Then
                sql &= " AND ISNULL(p.CampaignKey, 0) = " & campaignKey & vbCrLf
            End If

            Select Case activeOption
                Case 2
                    sql &= " AND p.Closed = 0 AND ISNULL(p.Template, 0) = 0" & vbCrLf
                Case 1
                    sql &= " AND p.Active = 1 AND ISNULL(p.Template, 0) = 0" & vbCrLf
                Case 3
                    sql &= " AND ps.TimeActive = 1 and p.Closed = 0" & vbCrLf
                Case 4
                    sql &= " AND ps.ExpenseActive = 1 and p.Closed = 0" & vbCrLf
                ' Unlike the first half, option 5 here does not test TemplateActive.
                Case 5
                    sql &= " AND Template = 1" & vbCrLf
                Case 6
                    sql &= " AND ps.TimeActive = 1 and ps.ExpenseActive = 1 and p.Closed = 0" & vbCrLf
                Case 7 'any exprt for templates
                    sql &= " AND ISNULL(p.Template, 0) != 1" & vbCrLf
            End Select

            ' Same dash handling and match rules as the first half, so both halves select on the
            ' same text.
            If value.EndsWith("--") Or value.EndsWith("-") Then
                If validateInput Then
                    sql &= " AND UPPER(p.ProjectNumber) = '" & dbSafeUpperValue & "'" & vbCrLf
                Else
                    sql &= " AND (UPPER(p.ProjectNumber) LIKE '%" & dbSafeUpperValue & "%' or UPPER(p.ProjectName) LIKE '%" & dbSafeUpperValue & "%'" & vbCrLf
                    sql &= " or UPPER(c.CustomerID) LIKE '%" & dbSafeUpperValue & "%' or UPPER(c.CompanyName) LIKE '%" & dbSafeUpperValue & "%')" & vbCrLf
                End If
            Else
                If validateInput Then
                    sql &= " AND REPLACE(UPPER(p.ProjectNumber), '--', '') = '" & dbSafeUpperValue & "'" & vbCrLf
                Else
                    sql &= " AND (REPLACE(UPPER(p.ProjectNumber), '--', '') LIKE '%" & dbSafeUpperValue & "%' or REPLACE(UPPER(p.ProjectName), '--', '') LIKE '%" & dbSafeUpperValue & "%'" & vbCrLf
                    sql &= " or REPLACE(UPPER(c.CustomerID), '--', '') LIKE '%" & dbSafeUpperValue & "%' or REPLACE(UPPER(c.CompanyName), '--', '') LIKE '%" & dbSafeUpperValue & "%')" & vbCrLf
                End If
            End If

            ' The ORDER BY applies to the whole UNION result. ProjectNumber is left unqualified,
            ' naming the output column shared by both halves.
            sql &= " Order By c.CustomerID, ProjectNumber"
            ' execQuery runs the finished sql field. Its table is then returned through
            ' setResponse.
            execQuery()
            Return setResponse()
        End Function

    End Class

End Namespace

' Provides a web application's business helpers: sign-in checks against stored encrypted passwords
' or a company's LDAP directory, chargeback code checks, event attendance rules, an HTML table of
' an entity's attached links, and the markup or commission rate for purchase, expense, print and
' broadcast lines. Every database step goes through the single DAL in d. A method clears its
' parameters, adds its own, then runs a stored procedure, so calls interleaved on one Functions
' object would mix their parameters. The four rate methods share one scheme: they pick a source
' from the project's GetMarkupFrom value and leave the chosen mode in MarkupMode for the caller.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Math
Imports System.Text
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Security.FormsAuthentication
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports Aspose.Pdf

Partial Public Class Functions

    ''' <summary>
    ''' Shared by every method here. Its parameter list carries over between calls, which is why
    ''' each query first calls RemoveParameters.
    ''' </summary>
    Public d As GALTEVIO.Framework.DAL
    ''' <summary>
    ''' Each rate method overwrites this with the mode it used: 1 client company, 2 project, 3 item,
    ''' 4 item rate sheet, 5 task. A caller reads it after the call to learn where the returned rate
    ''' came from.
    ''' </summary>
    Public MarkupMode As Short
    Private u As GALTEVIO.Framework.Utilities

    Public Sub New()
        d = New DAL
        u = New Utilities
    End Sub

#Region "SSO Authentication"

    ''' <summary>
    ''' Sends the user ID, the company key and the directory's values for the company's mapped
    ''' attributes to sptUserGetBySSO, and returns the row it gives back. If logging or building the
    ''' parameters throws, the stack trace is logged and Nothing is returned, which validateLogin
    ''' reports as ErrorCode 3.
    ''' </summary>
    Private Function updateSSOUser(ByVal userID As String, ByVal ssoSettings As DataRow, ByVal oLDAP As Object) As DataRow
        Dim dr As DataRow
        Try
            ' Each line logs the settings column's attribute name beside the value the directory
            ' returned for it, so a wrong attribute mapping shows up in the debug log.
            u.logDebug("@UserID '" & userID & "'")
            u.logDebug("@FirstName '" & ssoSettings("LDAPFirstNameAttr") & "' = '" & oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPFirstNameAttr"))) & "'")
            u.logDebug("@LastName '" & ssoSettings("LDAPLastNameAttr") & "' = '" & oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPLastNameAttr"))) & "'")
            u.logDebug("@Email '" & ssoSettings("LDAPEmailAttr") & "' = '" & oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPEmailAttr"))) & "'")
            u.logDebug("@Phone '" & ssoSettings("LDAPPhoneAttr") & "' = '" & oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPPhoneAttr"))) & "'")
            u.logDebug("@SecurityGroupName '" & ssoSettings("LDAPSecurityGroupAttr") & "' = '" & oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPSecurityGroupAttr"))) & "'")
            u.logDebug("@CompanyName '" & ssoSettings("LDAPClientAttr") & "' = '" & oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPClientAttr"))) & "'")
            d.RemoveParameters(False)
            d.AddParameter("@UserID", userID)
            d.AddParameter("@CompanyKey", ssoSettings("CompanyKey"))
            d.AddParameter("@FirstName", u.DBValue(oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPFirstNameAttr")))))
            d.AddParameter("@LastName", u.DBValue(oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPLastNameAttr")))))
            d.AddParameter("@Email", u.DBValue(oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPEmailAttr")))))
            d.AddParameter("@Phone", u.DBValue(oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPPhoneAttr")))))
            d.AddParameter("@SecurityGroupName", u.DBValue(oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPSecurityGroupAttr")))))
            d.AddParameter("@CompanyName", u.DBValue(oLDAP.GetAttribute(u.OverrideNull(ssoSettings("LDAPClientAttr")))))

        Catch ex As Exception
            u.logDebug(" ---------------  updateSSOUser  ---------------")
            u.logDebug(ex.StackTrace)
            Return Nothing
        End Try
        ' Runs outside the Try, so a database error here is not caught and reaches validateLogin's
        ' caller.
        dr = d.ExecuteDataRow("sptUserGetBySSO")
        Return dr
    End Function
    ''' <summary>
    ''' Keeps the text before the first dot, or the whole string when there is no dot. For example,
    ''' "sales.portal.test" gives "sales".
    ''' </summary>
    Private Function getSSOURLPRefix(ByVal url As String) As String
        If url.IndexOf(".") < 0 Then Return url
        Return url.Substring(0, url.IndexOf("."))
    End Function

    ''' <summary>
    ''' Checks a sign-in: ErrorCode 0 and the UserKey when the user is active and the password is the one
    ''' SavePassword stored. A password that no longer meets the company's rules gives ErrorCode 12 with the
    ''' rules in PasswordRequirements. A company whose SSO settings (found by the prefix of ssoURL, else by the
    ''' user's company) name an LDAP server checks the password against its directory instead, and the user's
    ''' row is created or updated from the directory's attributes.
    ''' </summary>
    Public Function validateLogin(ByVal userID As String, ByVal password As String, ByVal version As String, ByVal ssoURL As String) As com.TheSilentGroup.Fluorine.ASObject
        ' These defaults pair ErrorCode 0 with an error string. Every branch below either
        ' overwrites ErrorCode or clears ErrorString, so a caller must test ErrorCode, not
        ' ErrorString.
        Dim result As New com.TheSilentGroup.Fluorine.ASObject
        result("ErrorCode") = 0
        result("ErrorString") = "Invalid login information - 001"
        result("UserKey") = 0
        result("PasswordRequirements") = ""

        ' The SSO settings row is looked up by both the URL prefix and the user ID. When no row
        ' comes back, the local password path below is taken.
        d.RemoveParameters(False)
        d.AddParameter("@SSOURLPrefix", getSSOURLPRefix(ssoURL))
        d.AddParameter("@UserID", userID)
        Dim ssoSettings As DataRow = d.ExecuteDataRow("sptPreferenceGetSSO")
        Dim drUser As DataRow = Nothing
        If ssoSettings Is Nothing Then
            d.RemoveParameters(False)
            d.AddParameter("@UserID", userID)
            drUser = d.ExecuteDataRow("sptUserGetByID")
            ' An empty password is refused before any decryption. Otherwise the stored password is
            ' decrypted and compared as plain text. On a mismatch drUser is set to Nothing, so a
            ' wrong password and an unknown user both end as ErrorCode 3.
            If drUser IsNot Nothing AndAlso (password.Length = 0 OrElse u.Decrypt(u.OverrideNull(drUser("Password")), True, False) <> password) Then drUser = Nothing
        Else
            ' Declared As Object so that LDAP and LDAPS instances can share the calls below.
            ' Authenticate, ErrorString and GetAttribute are therefore resolved at run time.
            Dim oLDAP As Object
            With ssoSettings
                ' An empty LDAPSSLMode selects the plain LDAP class. Any other value selects LDAPS
                ' and is passed to it as its SSL mode.
                If .Item("LDAPSSLMode") = "" Then
                    oLDAP = New LDAP(.Item("LDAPServer"), .Item("LDAPRootDN"), .Item("LDAPTimeout"), .Item("LDAPPort"), .Item("LDAPAdminUserID"), .Item("LDAPAdminPassword"), .Item("LDAPUseAD"), .Item("LDAPSearchAttr"), .Item("LDAPVersion"), .Item("LDAPSearchScope"))
                Else
                    oLDAP = New LDAPS(.Item("LDAPServer"), .Item("LDAPRootDN"), .Item("LDAPTimeout"), .Item("LDAPPort"), .Item("LDAPAdminUserID"), .Item("LDAPAdminPassword"), .Item("LDAPUseAD"), .Item("LDAPSearchAttr"), .Item("LDAPSSLMode"), .Item("LDAPVersion"), .Item("LDAPSearchScope"))
                End If
            End With
            If oLDAP.Authenticate(userID, password) = LDAP.AuthenticateResult.Validated Then
                drUser = updateSSOUser(userID, ssoSettings, oLDAP)
            ElseIf oLDAP.ErrorString <> "" Then
                result("ErrorString") = oLDAP.ErrorString
            End If
        End If
        Dim requirements As String = ""
        If drUser Is Nothing Then
            result("ErrorCode") = 3
        ElseIf Not u.DBBool(drUser("Active")) Then
            result("ErrorCode") = 4
            result("ErrorString") = "This user is not active"
        ElseIf ssoSettings Is Nothing AndAlso ValidatePasswordFormat(password, userID, drUser("UserKey"), requirements) < 0 Then
            result("ErrorCode") = 12
            result("ErrorString") = "Your password no longer meets the password requirements"
            result("PasswordRequirements") = requirements
        Else
            result("ErrorString") = ""
            result("UserKey") = drUser("UserKey")
        End If
        Return result
    End Function

#End Region
#Region "Chargeback"
    ''' <summary>
    ''' Returns 0 unless sptCBCodeValidateExternal reports 1 for the code. For Type "LLNL" with
    ''' AddToDB, it then runs sptCBCodeValidate and returns that procedure's return value. For
    ''' "LLNL" without AddToDB it returns 1. Any other Type falls through to 0, even when the
    ''' external check passed.
    ''' </summary>
    Public Function ValidateChargeBack(ByVal CompanyKey As Int64, ByVal Type As String, ByVal Code As String, ByVal AddToDB As Boolean) As Int64
        d.RemoveParameters(False)
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@CBCode", Code)
        d.ExecNonQuery("sptCBCodeValidateExternal")
        If d.ReturnValue <> 1 Then
            Return 0
        Else
            Select Case Type
                Case "LLNL"
                    If AddToDB Then
                        d.RemoveParameters(False)
                        d.AddParameter("@CBCode", Code)
                        d.AddParameter("@CompanyKey", CompanyKey)
                        d.AddParameter("@Active", 1)
                        d.ExecNonQuery("sptCBCodeValidate")
                        Return d.ReturnValue
                    Else
                        Return 1
                    End If
                Case Else

            End Select
            Return 0
        End If
    End Function

#End Region

    ''' <summary>
    ''' Only EventLevel 1, 2 and 3 can yield True; any other level gives False. With Visibility
    ''' other than 1, the answer is just whether Attendee is 1. With Visibility 1 in list view
    ''' (CalendarView False), the answer is also just Attendee = 1.
    ''' </summary>
    Public Function IsAttendee(ByVal EventLevel As Int16, ByVal Visibility As Int16, ByVal IsAssigned As Int16, ByVal Attendee As Int16, Optional ByVal CalendarView As Boolean = True) As Boolean
        IsAttendee = False

        If EventLevel = 1 Then
            If Attendee = 1 Then IsAttendee = True
        ElseIf EventLevel = 2 Then
            ' In calendar view, an assigned user also counts at level 2. For example, Attendee 0
            ' and IsAssigned 1 give True here, but False when CalendarView is False.
            If Visibility = 1 Then
                If CalendarView Then
                    If Attendee = 1 Or IsAssigned = 1 Then
                        IsAttendee = True
                    End If
                Else
                    If Attendee = 1 Then
                        IsAttendee = True
                    Else
                        IsAttendee = False
                    End If
                End If
            Else
                If Attendee = 1 Then IsAttendee = True
            End If
        ElseIf EventLevel = 3 Then
            ' In calendar view, a visible level 3 event counts for everyone, whatever Attendee and
            ' IsAssigned hold.
            If Visibility = 1 Then
                If CalendarView Then
                    IsAttendee = True
                Else
                    If Attendee = 1 Then
                        IsAttendee = True
                    Else
                        IsAttendee = False
                    End If
                End If
            Else
                If Attendee = 1 Then IsAttendee = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds one table row per link from sptLinkGetEntityLinks. When no rows come back
    ''' (d.Populated false), it returns an empty string rather than an empty table.
    ''' </summary>
    Public Function GetLinks(ByVal Entity As String, ByVal EntityKey As Int64, ByVal Theme As Int64, Optional ByVal EditLinks As String = "", Optional ByVal CSS As String = "formlabel") As String
        Dim sPath As String
        Dim dr As DataRowView
        Dim sb As New StringBuilder

        sPath = ""
        d.RemoveParameters(False)
        d.AddParameter("@AssociatedEntity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        Dim oData As DataView
        oData = d.ExecuteDataView("sptLinkGetEntityLinks")
        ' The current page path is needed only as the base for delete links. It stays empty when
        ' EditLinks is empty, and no delete cells are drawn then.
        If EditLinks.Length > 0 Then
            sPath = HttpContext.Current.Request.Url.AbsolutePath
        End If
        If d.Populated Then
            sb.Append("<table cellpadding=0 cellspacing=0 border=0 width=""100%"">")
            For Each dr In oData
                sb.Append("<tr>")
                If EditLinks.Length > 0 Then
                    ' Each delete link points back to the current page with EditLinks plus the
                    ' row's LinkKey as its query, so the page handling that query performs the
                    ' deletion.
                    sb.Append("<td class=""" & CSS & """ width=""1%""><a href=""" & u.BuildLink(sPath, EditLinks & "&LinkKey=" & dr("LinkKey"), False) & """><img src=""../images/" & Theme & "/icon_delete.gif"" border=0 align=absmiddle></a></td>")
                End If
                ' Type 1 is a stored file, 2 an external URL and 3 a form. Any other value,
                ' including what OverrideNull substitutes as 4, adds no view or name cells. Such a
                ' row then holds only the delete cell, or nothing.
                Select Case u.OverrideNull(dr("Type"), 4)
                    Case 1
                        sb.Append("<td class=""" & CSS & """ width=""1%""><a target='_blank' href=""" & u.BuildLink("../da/file_download.aspx", "FileKey=" & dr("FileKey"), False) & """><img src=""../images/" & Theme & "/icon_view.gif"" border=0 align=absmiddle></a></td>")
                        sb.Append("<td class=""" & CSS & """ width=""100%"">" & HttpUtility.HtmlEncode(dr("FileName")) & "</td>")
                    Case 2
                        sb.Append("<td class=""" & CSS & """ width=""1%""><a href=""")
                        ' The URL is normalised by LinkHref and then attribute-encoded, because it
                        ' comes from stored data rather than from a link built here.
                        sb.Append(HttpUtility.HtmlAttributeEncode(LinkHref(Convert.ToString(dr("URL")))) & """ target='_blank'><img src=""../images/" & Theme & "/icon_view.gif"" border=0 align=absmiddle></a></td>")
                        sb.Append("<td class=""" & CSS & """ width=""100%"">" & HttpUtility.HtmlEncode(dr("URLName")) & "</td>")
                    Case 3
                        sb.Append("<td class=""" & CSS & """ width=""1%""><a href=""" & u.BuildLink("../forms/form_detail.aspx", "FormKey=" & dr("FormKey") & "&FormDefKey=" & dr("FormDefKey"), False) & """ target=_blank" & "><img src=""../images/" & Theme & "/icon_view.gif"" border=0 align=absmiddle></a></td>")
                        sb.Append("<td class=""" & CSS & """ width=""100%"">" & HttpUtility.HtmlEncode(dr("Subject")) & "</td>")
                End Select
                sb.Append("</tr>")
            Next
            sb.Append("</table>")
            ' The view is disposed only when populated. Either way, the reference is dropped
            ' afterwards.
            oData.Dispose()
        End If
        oData = Nothing
        GetLinks = sb.ToString
    End Function
    Private Function LinkHref(ByVal url As String) As String
        Dim target As System.Uri = Nothing
        If InStr(url, "://") > 0 AndAlso System.Uri.TryCreate(url, System.UriKind.Absolute, target) Then
            Select Case target.Scheme
                Case System.Uri.UriSchemeHttp, System.Uri.UriSchemeHttps, System.Uri.UriSchemeFtp, System.Uri.UriSchemeFile, System.Uri.UriSchemeNews, System.Uri.UriSchemeNntp, System.Uri.UriSchemeGopher
                    Return url
            End Select
        End If
        Return "http://" & url
    End Function
    Public Sub DeleteLink(ByVal LinkKey As Int64)
        d.RemoveParameters(False)
        ' The key is sent with an Int type, so a value outside the Int32 range fails at the
        ' database call.
        d.AddParameter("@LinkKey", SqlDbType.Int, LinkKey)
        d.ExecNonQuery("sptLinkRemoveLink")
    End Sub
    Public Sub DeleteLinks(ByVal Entity As String, ByVal EntityKey As Int64)
        d.RemoveParameters(False)
        ' Removes every link of the entity in one call, using the same entity name and key pair
        ' that GetLinks reads.
        d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, Entity)
        d.AddParameter("@EntityKey", SqlDbType.Int, EntityKey)
        d.ExecNonQuery("sptLinkDeleteEntity")
    End Sub

    ''' <summary>
    ''' Without a project it always uses mode 3, the item's own markup. With a project it uses the
    ''' project's GetMarkupFrom, with 5 (task) taken when that is null. Every branch that lacks an
    ''' ID, a key or a rate sheet returns 0. A mode outside 1 to 5 also returns 0, because result is
    ''' never assigned.
    ''' </summary>
    Public Function GetPurchaseMarkup(ByVal CompanyKey As Int64, ByVal ProjectKey As Int64, ByVal TaskID As String, ByVal ItemID As String, Optional ByVal itemType As ItemType = ItemType.Purchase) As Double
        Dim dr As DataRow
        Dim oProject As DataRow = Nothing
        Dim result As Double
        Dim lMarkupMode As Short
        Dim itemKey As Int64

        If ProjectKey > 0 Then
            oProject = GetProjectRow(ProjectKey)
            lMarkupMode = u.OverrideNull(oProject("GetMarkupFrom"), 5)
        Else
            lMarkupMode = 3
        End If

        MarkupMode = lMarkupMode
        Select Case lMarkupMode
            ' Mode 1 reads ItemMarkup from the project's client company. A project with no client
            ' gives 0.
            Case 1
                If u.OverrideNull(oProject("ClientKey"), CType(Nothing, Int64)) = Nothing Then
                    result = 0
                Else
                    d.RemoveParameters(False)
                    d.AddParameter("@CompanyKey", oProject("ClientKey"))
                    dr = d.ExecuteDataRow("sptCompanyGet")
                    result = u.OverrideNull(dr("ItemMarkup"), 0, 4)
                End If
            Case 2
                result = u.OverrideNull(oProject("ItemMarkup"), 0, 4)
            ' ValidItemID turns the text ID into a key of the given item type. An Int64 compared
            ' with Nothing is compared with 0, so a key of 0 means "not found".
            Case 3
                If ItemID.Length = 0 Then
                    result = 0
                Else
                    itemKey = ValidItemID(CompanyKey, ItemID, itemType)
                    If itemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@ItemKey", itemKey)
                        dr = d.ExecuteDataRow("sptItemGet")
                        result = u.OverrideNull(dr("Markup"), 0, 4)
                    End If
                End If
            Case 4
                If ItemID.Length = 0 Then
                    result = 0
                Else
                    ' Rate sheet mode needs both a rate sheet on the project and a valid item ID.
                    ' Either one missing gives 0.
                    If u.OverrideNull(oProject("ItemRateSheetKey"), 0) > 0 Then
                        itemKey = ValidItemID(CompanyKey, ItemID, itemType)
                        If itemKey = Nothing Then
                            result = 0
                        Else
                            d.RemoveParameters(False)
                            d.AddParameter("@ItemRateSheetKey", SqlDbType.Int, oProject("ItemRateSheetKey"))
                            d.AddParameter("@ItemKey", SqlDbType.Int, itemKey)
                            dr = d.ExecuteDataRow("sptItemRateSheetDetailGetRate")
                            ' When the rate sheet line has UseUnitRate set, its UnitRate is
                            ' returned in place of a markup. The caller gets a rate rather than a
                            ' percentage in that case.
                            If u.OverrideNull(dr("UseUnitRate"), 0) = 0 Then
                                result = u.OverrideNull(dr("Markup"), 0, 4)
                            Else
                                result = u.OverrideNull(dr("UnitRate"), 0, 4)
                            End If
                        End If
                    Else
                        result = 0
                    End If
                End If
            Case 5
                If TaskID.Length = 0 Then
                    result = 0
                Else
                    ' Task mode resolves TaskID within the project, counting only budget tasks,
                    ' and returns that task's Markup.
                    itemKey = ValidTask(ProjectKey, TaskID, TaskRestriction.BudgetOnly)
                    If itemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@TaskKey", itemKey)
                        dr = d.ExecuteDataRow("sptTaskGet")
                        result = u.OverrideNull(dr("Markup"), 0, 4)
                    End If
                End If
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Returns the purchase item's UnitRate, or 0 when ItemID is empty or does not resolve to a
    ''' key.
    ''' </summary>
    Public Function GetPurchaseUnitRate(ByVal CompanyKey As Int64, ByVal ItemID As String) As Double
        Dim dr As DataRow
        If ItemID.Length = 0 Then
            Return 0
        Else
            Dim itemKey As Int64 = ValidItemID(CompanyKey, ItemID, ItemType.Purchase)
            If itemKey = Nothing Then
                Return 0
            Else
                d.RemoveParameters(False)
                d.AddParameter("@ItemKey", itemKey)
                dr = d.ExecuteDataRow("sptItemGet")
                Return u.OverrideNull(dr("UnitRate"), 0, 4)
            End If
        End If
    End Function
    ''' <summary>
    ''' Unlike the other rate methods, it takes an item key rather than an ID, so nothing is looked
    ''' up by type. A project key that finds no project row falls back to mode 5 instead of reading
    ''' the missing row.
    ''' </summary>
    Public Function GetExpenseItemMarkup(ByVal CompanyKey As Int64, ByVal ProjectKey As Int64, ByVal TaskID As String, ByVal ItemKey As Int64) As Double
        Dim result As Double
        Dim dr As DataRow
        Dim oProject As DataRow = Nothing
        Dim lMarkupMode As Short

        If ProjectKey = 0 Then
            lMarkupMode = 3
        Else
            oProject = GetProjectRow(ProjectKey)
            If Not IsNothing(oProject) Then
                lMarkupMode = u.OverrideNull(oProject("GetMarkupFrom"), 5)
            Else
                lMarkupMode = 5
            End If
        End If

        MarkupMode = lMarkupMode
        Select Case lMarkupMode
            Case 1
                If u.OverrideNull(oProject("ClientKey"), CType(Nothing, Int64)) = Nothing Then
                    result = 0
                Else
                    d.RemoveParameters(False)
                    d.AddParameter("@CompanyKey", oProject("ClientKey"))
                    dr = d.ExecuteDataRow("sptCompanyGet")
                    result = u.OverrideNull(dr("ItemMarkup"), 0, 4)
                End If
            Case 2
                result = u.OverrideNull(oProject("ItemMarkup"), 0, 4)
            ' Modes 3 and 4 both return the item's own Markup; no rate sheet is consulted for
            ' expenses.
            Case 3, 4
                If ItemKey = Nothing Then
                    result = 0
                Else
                    If ItemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@ItemKey", ItemKey)
                        dr = d.ExecuteDataRow("sptItemGet")
                        result = u.OverrideNull(dr("Markup"), 0, 4)
                    End If
                End If
            Case 5
                If TaskID.Length = 0 Then
                    result = 0
                Else
                    ' ItemKey is reused to hold the task key. Because it is ByVal, the caller's
                    ' value is unchanged.
                    ItemKey = ValidTask(ProjectKey, TaskID, TaskRestriction.BudgetOnly)
                    If ItemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@TaskKey", ItemKey)
                        dr = d.ExecuteDataRow("sptTaskGet")
                        result = u.OverrideNull(dr("Markup"), 0, 4)
                    End If
                End If
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Follows the same mode rules as GetPurchaseMarkup for print items. Client, project and task
    ''' modes read IOCommission, while item and rate sheet modes read Markup.
    ''' </summary>
    Public Function GetPrintCommission(ByVal CompanyKey As Int64, ByVal ProjectKey As Int64, ByVal TaskID As String, ByVal ItemID As String) As Double
        Dim dr As DataRow
        Dim oProject As DataRow = Nothing
        Dim result As Double
        Dim itemKey As Int64
        Dim lMarkupMode As Short

        If ProjectKey = 0 Then
            lMarkupMode = 3
        Else
            oProject = GetProjectRow(ProjectKey)
            lMarkupMode = u.OverrideNull(oProject("GetMarkupFrom"), 5)
        End If

        MarkupMode = lMarkupMode
        Select Case lMarkupMode
            Case 1
                If u.OverrideNull(oProject("ClientKey"), CType(Nothing, Int64)) = Nothing Then
                    result = 0
                Else
                    d.RemoveParameters(False)
                    d.AddParameter("@CompanyKey", oProject("ClientKey"))
                    dr = d.ExecuteDataRow("sptCompanyGet")
                    result = u.OverrideNull(dr("IOCommission"), 0, 4)
                End If
            Case 2
                result = u.OverrideNull(oProject("IOCommission"), 0, 4)
            Case 3
                If ItemID.Length = 0 Then
                    result = 0
                Else
                    itemKey = ValidItemID(CompanyKey, ItemID, ItemType.Print)
                    If itemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@ItemKey", itemKey)
                        dr = d.ExecuteDataRow("sptItemGet")
                        result = u.OverrideNull(dr("Markup"), 0, 4)
                    End If
                End If
            ' Unlike the purchase version, the rate sheet line's UseUnitRate flag is not checked,
            ' so its Markup is returned even when a unit rate is in use.
            Case 4
                If ItemID.Length = 0 Then
                    result = 0
                Else
                    If u.OverrideNull(oProject("ItemRateSheetKey"), 0) > 0 Then
                        itemKey = ValidItemID(CompanyKey, ItemID, ItemType.Print)
                        If itemKey = Nothing Then
                            result = 0
                        Else
                            d.RemoveParameters(False)
                            d.AddParameter("@ItemRateSheetKey", SqlDbType.Int, oProject("ItemRateSheetKey"))
                            d.AddParameter("@ItemKey", SqlDbType.Int, itemKey)
                            dr = d.ExecuteDataRow("sptItemRateSheetDetailGetRate")
                            result = u.OverrideNull(dr("Markup"), 0, 4)
                        End If
                    Else
                        result = 0
                    End If
                End If
            Case 5
                If TaskID.Length = 0 Then
                    result = 0
                Else
                    itemKey = ValidTask(ProjectKey, TaskID, TaskRestriction.BudgetOnly)
                    If itemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@TaskKey", itemKey)
                        dr = d.ExecuteDataRow("sptTaskGet")
                        result = u.OverrideNull(dr("IOCommission"), 0, 4)
                    End If
                End If
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Mirrors GetPrintCommission for broadcast items. Client, project and task modes read
    ''' BCCommission, while item and rate sheet modes read Markup.
    ''' </summary>
    Public Function GetBroadcastCommission(ByVal CompanyKey As Int64, ByVal ProjectKey As Int64, ByVal TaskID As String, ByVal ItemID As String) As Double
        Dim dr As DataRow
        Dim oProject As DataRow = Nothing
        Dim result As Double
        Dim itemKey As Int64
        Dim lMarkupMode As Short

        If ProjectKey = 0 Then
            lMarkupMode = 3
        Else
            oProject = GetProjectRow(ProjectKey)
            lMarkupMode = u.OverrideNull(oProject("GetMarkupFrom"), 5)
        End If

        MarkupMode = lMarkupMode
        Select Case lMarkupMode
            Case 1
                If u.OverrideNull(oProject("ClientKey"), CType(Nothing, Int64)) = Nothing Then
                    result = 0
                Else
                    d.RemoveParameters(False)
                    d.AddParameter("@CompanyKey", oProject("ClientKey"))
                    dr = d.ExecuteDataRow("sptCompanyGet")
                    result = u.OverrideNull(dr("BCCommission"), 0, 4)
                End If
            Case 2
                result = u.OverrideNull(oProject("BCCommission"), 0, 4)
            Case 3
                If ItemID.Length = 0 Then
                    result = 0
                Else
                    itemKey = ValidItemID(CompanyKey, ItemID, ItemType.Broadcast)
                    If itemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@ItemKey", itemKey)
                        dr = d.ExecuteDataRow("sptItemGet")
                        result = u.OverrideNull(dr("Markup"), 0, 4)
                    End If
                End If
            Case 4
                If ItemID.Length = 0 Then
                    result = 0
                Else
                    If u.OverrideNull(oProject("ItemRateSheetKey"), 0) > 0 Then
                        ' The item is resolved as a broadcast item, so an ID belonging to another
                        ' item type gives key 0 and a result of 0.
                        itemKey = ValidItemID(CompanyKey, ItemID, ItemType.Broadcast)
                        If itemKey = Nothing Then
                            result = 0
                        Else
                            d.RemoveParameters(False)
                            d.AddParameter("@ItemRateSheetKey", SqlDbType.Int, oProject("ItemRateSheetKey"))
                            d.AddParameter("@ItemKey", SqlDbType.Int, itemKey)
                            dr = d.ExecuteDataRow("sptItemRateSheetDetailGetRate")
                            result = u.OverrideNull(dr("Markup"), 0, 4)
                        End If
                    Else
                        result = 0
                    End If
                End If
            ' Task mode returns the task's BCCommission. An empty TaskID, or one that is not a
            ' budget task of the project, gives 0.
            Case 5
                If TaskID.Length = 0 Then
                    result = 0
                Else
                    itemKey = ValidTask(ProjectKey, TaskID, TaskRestriction.BudgetOnly)
                    If itemKey = Nothing Then
                        result = 0
                    Else
                        d.RemoveParameters(False)
                        d.AddParameter("@TaskKey", itemKey)
                        dr = d.ExecuteDataRow("sptTaskGet")
                        result = u.OverrideNull(dr("BCCommission"), 0, 4)
                    End If
                End If
        End Select
        Return result
    End Function

End Class

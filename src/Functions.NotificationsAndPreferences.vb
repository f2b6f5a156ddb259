' Builds and sends e-mail notifications for task updates, new clients, new vendors and project
' status changes, and also reads company preferences, lookup names, lab access and WebDAV server
' settings. Every query follows the same sequence on the shared d object: RemoveParameters,
' AddParameter for each input, execute a stored procedure, then check d.Populated before using the
' result. Recipients come from notification lists keyed by an ID such as TASKUPDATE or
' UPDATESTATUS and are added to an SMTP object built for the company. Mail goes out only after the
' body, subject and sender are set.
Imports System.Web
Imports Google.GData.Calendar
Imports Google.GData.Client
Imports System.Data.SqlClient
Imports nsoftware.IPWorksWeb
Imports nsoftware.IPWorks
Imports Google.GData.Extensions
Imports System.Resources
Imports Newtonsoft.Json
Imports System.Drawing.Imaging
Imports com.TheSilentGroup.Fluorine

Partial Public Class Functions

    ''' <summary>
    ''' Sends up to two separate "Task Update" mails from userEmail. The first goes to the company
    ''' TASKUPDATE list, filtered per row, with a body from spNotifyTaskDetails. The second goes to
    ''' the task's assignment notify list, with a body from sptTaskGet that adds Due By and
    ''' Description. The second part runs even when the first finds no task.
    ''' </summary>
    Public Sub SendTaskChangeNotification(ByVal projectKey As Int64, ByVal taskKey As Int64, ByVal userEmail As String, ByVal userName As String, ByVal companyKey As Int64)
        Dim dtList As DataTable, drList As DataRow, curDate As String, brc As SMTP, drTask As DataRow
        Dim myBody As String

        ' Recipients build up on brc through AddTo, so this instance is used only for the first
        ' mail.
        brc = New SMTP(companyKey)
        Dim myDBSession As DBSession = New DBSession
        ' The "style" session is loaded only to get the company culture, which every date below is
        ' formatted with.
        myDBSession.Load("style", companyKey)
        Dim cultureIndex As Integer = myDBSession.Culture


        ' Parameters are cleared first so none left over from an earlier call on d reach this
        ' procedure.
        d.RemoveParameters()
        d.AddParameter("@TaskKey", SqlDbType.Int, taskKey)
        drTask = d.ExecuteDataRow("spNotifyTaskDetails")

        ' Without a task row, the first mail is skipped and control goes straight to the
        ' assignment-list part.
        If d.Populated Then
            'Create Body Message
            myBody = "The following task was updated by " & userName & " on " & u.ToLocalDate(Now().ToShortDateString(), cultureIndex) & vbCrLf

            myBody = myBody & "Project              : " & drTask.Item("ProjectNumber") & " - " & drTask.Item("ProjectName") & vbCrLf
            ' The TaskID prefix is added only when it is non-empty, giving for example "T12 -
            ' Design" rather than just "Design".
            If Len(u.OverrideNull(drTask.Item("TaskID"), "")) > 0 Then myBody = myBody & "Task                 : " & u.OverrideNull(drTask.Item("TaskID"), "") & " - " & drTask.Item("TaskName") & vbCrLf _
            Else myBody = myBody & "Task                 : " & drTask.Item("TaskName") & vbCrLf
            ' Null dates become "" before ToLocalDate, so missing dates still produce their
            ' labelled line.
            curDate = u.OverrideNull(drTask.Item("PlanStart"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Plan Start Date      : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("PlanComplete"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Plan Complete Date   : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("ActStart"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Actual Start Date    : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("ActComplete"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Actual Complete Date : " & curDate & vbCrLf
            ' A null PercComp shows as "0%".
            myBody = myBody & "% Complete           : " & CStr(u.OverrideNull(drTask.Item("PercComp"), 0)) & "%" & vbCrLf
            myBody &= "Sent From: Functions Update 1" & vbCrLf

            myBody = myBody & vbCrLf & u.OverrideNull(drTask.Item("Comments")) & vbCrLf

            d.RemoveParameters()
            d.AddParameter("@NotificationID", SqlDbType.VarChar, 20, "TASKUPDATE")
            d.AddParameter("@CompanyKey", SqlDbType.Int, companyKey)
            d.AddParameter("@ProjectKey", SqlDbType.Int, projectKey)
            ' The list is scoped to this company and project, and each row carries a Value that
            ' selects the rule applied below.
            dtList = d.ExecuteDataTable("sptNotificationIDCompanyList")
            If d.Populated Then
                For Each drList In dtList.Rows
                    ' Value 1 means anyone assigned to the project, 2 means the task's account
                    ' manager, and 3 means users in the task's office. A null Value becomes 0, and
                    ' 0 or any other value adds nobody.
                    Select Case u.OverrideNull(drList.Item("Value"), 0)
                        Case 1
                            If drList.Item("AssignedToProject") = 1 Then
                                brc.AddTo(u.OverrideNull(drList.Item("Email")))
                            End If
                        Case 2
                            ' The differing defaults (-1 against 0) stop a null UserKey from
                            ' matching a null AccountManager.
                            If u.OverrideNull(drList.Item("UserKey"), -1) = u.OverrideNull(drTask.Item("AccountManager"), 0) Then
                                brc.AddTo(u.OverrideNull(drList.Item("Email")))
                            End If
                        Case 3
                            ' The office must match and also be above zero, so rows and tasks that
                            ' both lack an office do not match.
                            If u.OverrideNull(drList.Item("OfficeKey"), -1) = u.OverrideNull(drTask.Item("OfficeKey"), 0) And u.OverrideNull(drList.Item("OfficeKey"), 0) > 0 Then
                                brc.AddTo(u.OverrideNull(drList.Item("Email")))
                            End If
                    End Select
                Next
            End If

            ' SendMail is called only when at least one address was collected.
            If brc.Recipients.Count > 0 Then
                With brc
                    .Subject = "Task Update"
                    .Body = myBody
                    .From = userEmail
                    .SendMail()
                End With

            End If

        End If

        d.RemoveParameters()
        d.AddParameter("@ProjectKey", projectKey)
        d.AddParameter("@TaskKey", taskKey)
        dtList = d.ExecuteDataTable("sptTaskAssignmentGetNotifyList")
        If d.Populated Then
            ' A fresh SMTP object keeps the first mail's recipients out of the second mail.
            brc = New SMTP(companyKey)
            d.RemoveParameters()
            d.AddParameter("@TaskKey", SqlDbType.Int, taskKey)
            drTask = d.ExecuteDataRow("sptTaskGet")
            ' A missing task row ends the whole method here, with nothing sent to the assignment
            ' list.
            If Not d.Populated Then Exit Sub

            myBody = "The following task was updated by " & userName & " on " & u.ToLocalDate(Now().ToShortDateString(), cultureIndex) & vbCrLf

            myBody = myBody & "Project              : " & drTask.Item("ProjectNumber") & " - " & drTask.Item("ProjectName") & vbCrLf
            If Len(u.OverrideNull(drTask.Item("TaskID"), "")) > 0 Then myBody = myBody & "Task                 : " & u.OverrideNull(drTask.Item("TaskID"), "") & " - " & drTask.Item("TaskName") & vbCrLf _
            Else myBody = myBody & "Task                 : " & drTask.Item("TaskName") & vbCrLf
            curDate = u.OverrideNull(drTask.Item("PlanStart"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Plan Start Date      : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("PlanComplete"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Plan Complete Date   : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("DueBy"), "")
            myBody = myBody & "Due By               : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("ActStart"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Actual Start Date    : " & curDate & vbCrLf
            curDate = u.OverrideNull(drTask.Item("ActComplete"), "")
            curDate = u.ToLocalDate(curDate, cultureIndex)
            myBody = myBody & "Actual Complete Date : " & curDate & vbCrLf
            myBody = myBody & "% Complete           : " & CStr(u.OverrideNull(drTask.Item("PercComp"), 0)) & "%" & vbCrLf
            myBody &= "Sent From: Functions Update 2" & vbCrLf

            ' Description gets its own block only when it is non-empty, but Comments are always
            ' appended.
            If u.OverrideNull(drTask.Item("Description")).Length > 0 Then
                myBody = myBody & vbCrLf & u.OverrideNull(drTask.Item("Description")) & vbCrLf
            End If

            myBody = myBody & vbCrLf & u.OverrideNull(drTask.Item("Comments")) & vbCrLf

            ' Every row on the assignment list is added, with no Value rule applied.
            For Each drList In dtList.Rows
                brc.AddTo(u.OverrideNull(drList.Item("Email")))
            Next

            If brc.Recipients.Count > 0 Then
                With brc
                    .Subject = "Task Update"
                    .Body = myBody
                    .From = userEmail
                    .SendMail()
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mails every address on the company NEWCLIENT list with an HTML body. ClientLabel replaces
    ''' the word "client" in the text, and CultureIndex formats the date, defaulting to 1033. If the
    ''' list is empty, nothing is built or sent.
    ''' </summary>
    Public Sub NotifyNewClient(ByVal CompanyKey As Int64, ByVal UserEmail As String, ByVal UserName As String, ByVal ClientName As String, ByVal ClientID As String, Optional ByVal ClientLabel As String = "Client", Optional ByVal CultureIndex As Integer = 1033)
        Dim oSMTP As SMTP
        Dim dvList As DataView, drrList As DataRowView

        d.RemoveParameters()
        d.AddParameter("@NotificationID", "NEWCLIENT")
        d.AddParameter("@CompanyKey", CompanyKey)
        ' A ProjectKey of 0 asks for the company-wide list, since a new client is not tied to a
        ' project.
        d.AddParameter("@ProjectKey", 0)
        dvList = d.ExecuteDataView("sptNotificationIDCompanyList")
        If Not d.Populated Then Exit Sub

        'Create Body Message
        Dim myBody As String
        ' User-supplied text is HTML-encoded because the body is sent as HTML. A label of
        ' "Customer" appears as "customer".
        myBody = "The following " & HttpUtility.HtmlEncode(LCase(ClientLabel)) & " was added by " & HttpUtility.HtmlEncode(UserName) & " on " & u.ToLocalDate(Now().ToShortDateString(), CultureIndex) & "<br />"
        myBody = myBody & "Name         : " & HttpUtility.HtmlEncode(ClientName) & "<br />"
        myBody = myBody & "" & HttpUtility.HtmlEncode(LCase(ClientLabel)) & " ID    : " & HttpUtility.HtmlEncode(ClientID) & "<br />"

        oSMTP = New SMTP(CompanyKey)
        With oSMTP
            .From = UserEmail
            ' The subject uses the lowercased label without encoding, for example "A new customer
            ' has been added".
            .Subject = "A new " & LCase(ClientLabel) & " has been added"
            .Body = myBody
            ' The same markup string is set both as Body and through SetHTMLBody.
            .SetHTMLBody(myBody)
            For Each drrList In dvList
                .AddTo(u.OverrideBlank(drrList.Item("Email")))
            Next
            .SendMail()
        End With
    End Sub

    ''' <summary>
    ''' Works the same way as NotifyNewClient, but with the NEWVENDOR list and fixed vendor wording.
    ''' </summary>
    Public Sub NotifyNewVendor(ByVal CompanyKey As Int64, ByVal UserEmail As String, ByVal UserName As String, ByVal VendorName As String, ByVal VendorID As String, Optional ByVal CultureIndex As Integer = 1033)
        Dim oSMTP As SMTP
        Dim dvList As DataView, drrList As DataRowView
        d.RemoveParameters()
        d.AddParameter("@NotificationID", "NEWVENDOR")
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ProjectKey", 0)
        dvList = d.ExecuteDataView("sptNotificationIDCompanyList")
        If Not d.Populated Then Exit Sub

        'Create Body Message
        Dim myBody As String
        myBody = "The following vendor was added by " & HttpUtility.HtmlEncode(UserName) & " on " & u.ToLocalDate(Now().ToShortDateString, CultureIndex) & "<br />"
        myBody = myBody & "Name         : " & HttpUtility.HtmlEncode(VendorName) & "<br />"
        myBody = myBody & "Vendor ID    : " & HttpUtility.HtmlEncode(VendorID) & "<br />"

        oSMTP = New SMTP(CompanyKey)
        With oSMTP
            .From = UserEmail
            .Subject = "A new vendor has been added"
            .Body = myBody
            .SetHTMLBody(myBody)
            For Each drrList In dvList
                .AddTo(u.OverrideBlank(drrList.Item("Email")))
            Next
            .SendMail()
        End With
    End Sub

    ''' <summary>
    ''' Logs a status-change event and mails the UPDATESTATUS list when the project's status has
    ''' changed. currentStatus is the prior status name and proj holds the new values. The mail body
    ''' is not built here; it is fetched from an emails page on the site.
    ''' </summary>
    Public Sub NotifyProjectStatusUsers(ByVal proj As DataRow, ByVal currentStatus As String, ByVal oldStatusKey As Int64, ByVal CompanyKey As Int64, ByVal UserKey As Int64, ByVal projectKey As Int64, ByVal userEmail As String)
        Dim myFunctions As New Functions

        'Log event
        Dim curStatus As String, bParam As String = "", dvList As DataView
        ' When the prior name equals the row's ProjectStatus, nothing is logged or mailed.
        If currentStatus = u.OverrideNull(proj.Item("ProjectStatus")) Then Exit Sub	    ' a change must have occured in order to add an event entry
        'if current status is null or old status is null then this is the first update to the status so do not create an event entry
        'create the event entry
        If projectKey = 0 Then Exit Sub
        ' An old status key of 0 is treated as a first status, so only the new value is reported;
        ' otherwise the text reads, for example, "Prior Status: Open  Current Status: Closed".
        If u.OverrideBlank(oldStatusKey, 0, "") = 0 Then
            curStatus = "Project Status was updated to " & proj.Item("ProjectStatus")
        Else
            curStatus = "Prior Status: " & currentStatus & "  Current Status: " & proj.Item("ProjectStatus")
        End If
        If u.OverrideNull(proj.Item("StatusNotes")).length > 0 Then
            curStatus = curStatus & vbCrLf & "Status Notes: " & proj.Item("StatusNotes")
        End If
        ' The event is logged before any recipient lookup, so it is recorded even when no mail
        ' goes out.
        LogEvent(UserKey, "Project", projectKey, "Update Project Status", projectKey, curStatus, u.OverrideNull(proj.Item("ProjectNumber")))
        'send e-mail
        d.RemoveParameters()
        d.AddParameter("@NotificationID", SqlDbType.VarChar, 20, "UPDATESTATUS")
        d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
        ' The list is looked up with the ProjectKey from the row, not with the projectKey
        ' argument.
        d.AddParameter("@ProjectKey", SqlDbType.Int, proj.Item("ProjectKey"))
        dvList = d.ExecuteDataView("sptNotificationIDCompanyList")

        If d.Populated Then
            'Create Body Message
            Dim oSMTP As New SMTP(CompanyKey)
            With oSMTP
                For Each dr In dvList
                    Dim email As String = u.OverrideNull(dr("Email"))
                    ' Rows whose address fails ValidateEMail are skipped before any rule is
                    ' checked.
                    If Not u.ValidateEMail(email) Then Continue For
                    Dim intValue As Int64 = u.OverrideNull(dr("Value"), 0)
                    ' Rules 1 to 3 match those in SendTaskChangeNotification, and Value 4 adds
                    ' every valid address on the list.
                    Select Case intValue
                        Case 1
                            If u.OverrideNull(dr("AssignedToProject"), 0) = 1 Then
                                .AddTo(u.OverrideNull(dr("Email")))
                            End If
                        Case 2
                            ' Task 17186
                            If u.OverrideNull(dr("UserKey"), -1) = u.OverrideNull(proj.Item("AccountManager"), 0) Then
                                .AddTo(u.OverrideNull(dr("Email")))
                            End If
                        Case 3
                            If u.OverrideNull(dr("OfficeKey"), 0) = u.OverrideNull(proj.Item("OfficeKey"), 0) And u.OverrideNull(dr("OfficeKey"), 0) > 0 Then
                                .AddTo(u.OverrideNull(dr("Email")))
                            End If
                        Case 4
                            .AddTo(u.OverrideNull(dr("Email")))
                    End Select
                Next
            End With

            ' The page rebuilds the message from these values, for example
            ' UserKey=5&ProjectKey=9&CompanyKey=1&Action=1&OldStatusKey=3&OldStatusName=Open.
            bParam = "UserKey=" & UserKey & "&ProjectKey=" & projectKey & "&CompanyKey=" & CompanyKey & "&Action=1&OldStatusKey=" & oldStatusKey & "&OldStatusName=" & currentStatus
            Dim myEmailAddress As String
            Dim myFileName As String = "project_setup.aspx"
            ' InstallLocation is compared after ToUpper, so "development" also selects the local
            ' address; otherwise the PublicSiteAddress setting is used.
            If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                myEmailAddress = u.BuildLink("http://localhost/wjapp/emails/" & myFileName, bParam)
            Else
                myEmailAddress = u.BuildLink(u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/emails/" & myFileName, bParam)
            End If
            ' The mail is sent only when GetBodyFromURL returns True.
            If oSMTP.GetBodyFromURL(myEmailAddress) Then
                oSMTP.Subject = "Updated Project Status"
                oSMTP.From = userEmail
                oSMTP.SendMail()
            End If
        End If
    End Sub
#Region "Settings"
    ''' <summary>
    ''' Returns the company's SystemEmail preference, or a fixed fallback address when that
    ''' preference is blank.
    ''' </summary>
    Public Function SystemEmail(ByVal companyKey As Int64) As String
        Return u.OverrideBlank(GetPreference(companyKey, "SystemEmail"), "system@notifications.example")
    End Function

    ''' <summary>
    ''' Returns "Unknown" instead of failing when no company row comes back.
    ''' </summary>
    Public Function GetCompanyName(ByVal lCompanyKey As Int64) As String
        Dim dr As DataRow

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, lCompanyKey)
        dr = d.ExecuteDataRow("sptCompanyGet")
        If d.Populated Then Return dr.Item("CompanyName") Else Return "Unknown"
    End Function
    ''' <summary>
    ''' Returns whatever sptCompanyGet yields without checking Populated, so callers must handle the
    ''' no-row case themselves.
    ''' </summary>
    Public Function GetCompanyRow(ByVal lCompanyKey As Int64) As DataRow
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, lCompanyKey)
        Return d.ExecuteDataRow("sptCompanyGet")

    End Function

    ''' <summary>
    ''' Follows the same lookup pattern as GetCompanyName and also falls back to "Unknown".
    ''' </summary>
    Public Function GetClientDivisionName(ByVal lClientDivisionKey As Int64) As String
        Dim dr As DataRow

        d.RemoveParameters()
        d.AddParameter("@ClientDivisionKey", SqlDbType.Int, lClientDivisionKey)
        dr = d.ExecuteDataRow("sptClientDivisionGet")
        If d.Populated Then Return dr.Item("DivisionName") Else Return "Unknown"
    End Function

    ''' <summary>
    ''' Product name lookup, with "Unknown" when no row is found.
    ''' </summary>
    Public Function GetClientProductName(ByVal lClientProductKey As Int64) As String
        Dim dr As DataRow

        d.RemoveParameters()
        d.AddParameter("@ClientProductKey", SqlDbType.Int, lClientProductKey)
        dr = d.ExecuteDataRow("sptClientProductGet")
        If d.Populated Then Return dr.Item("ProductName") Else Return "Unknown"
    End Function

    ''' <summary>
    ''' Campaign name lookup, with "Unknown" when no row is found.
    ''' </summary>
    Public Function GetCampaignName(ByVal lCampaignKey As Int64) As String
        Dim dr As DataRow

        d.RemoveParameters()
        d.AddParameter("@CampaignKey", SqlDbType.Int, lCampaignKey)
        dr = d.ExecuteDataRow("sptCampaignGet")
        If d.Populated Then Return dr.Item("CampaignName") Else Return "Unknown"
    End Function
    ''' <summary>
    ''' Unlike GetCampaignName, this returns the raw row without checking Populated.
    ''' </summary>
    Public Function GetCampaignRow(ByVal CampaignKey As Int64) As DataRow
        Dim dr As DataRow

        d.RemoveParameters()
        d.AddParameter("@CampaignKey", SqlDbType.Int, CampaignKey)
        dr = d.ExecuteDataRow("sptCampaignGet")
        Return dr

    End Function
    ' TFS ID - 2087
    Public Function GetPreference(ByVal CompanyKey As Int64, ByVal Setting As String) As String
        ' The whole preference row is read and the column named by Setting is picked from it, so
        ' Setting must be a column name. With no row, "" is returned.
        Dim drPref As DataRow, sReturn As String = ""

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
        drPref = d.ExecuteDataRow("sptPreferenceGet")
        If d.Populated Then sReturn = u.OverrideNull(drPref.Item(Setting))

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the full preference row, which GetWebDAVServerOptions reads WebDavServerKey and
    ''' WebDavAlternatePath from.
    ''' </summary>
    Public Function GetPreferenceRow(ByVal CompanyKey As Int64) As DataRow
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
        Return d.ExecuteDataRow("sptPreferenceGet")
    End Function

    ''' <summary>
    ''' Reads the mobile preference row through a separate procedure, with no type given for the
    ''' parameter.
    ''' </summary>
    Public Function GetMobilePreferenceRow(ByVal companyKey As Int64) As DataRow
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Return d.ExecuteDataRow("sptPreferenceGetMobile")
    End Function

    ' task 4895
    ' check if user can view a lab
    Public Function hasLab(ByVal companyKey As Int64, ByVal userKey As Int64, ByVal labID As String) As Boolean
        ' The answer comes from the procedure's return value converted by u.DBBool, not from any
        ' returned rows.
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@UserKey", userKey)
        d.AddParameter("@LabID", labID)
        d.ExecNonQuery("sptLabUserHasLab")

        Return u.DBBool(d.ReturnValue)
    End Function
    ''' <summary>
    ''' Without a user, this checks the company's lab list instead. It is True only when a row with
    ''' this LabID exists and its HasLab is 1.
    ''' </summary>
    Public Function hasLab(ByVal companyKey As Int64, ByVal labID As String) As Boolean
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Dim dv As DataView = d.ExecuteDataView(CommandType.StoredProcedure, "sptLabGetCompanyList")
        Dim bHasLab As Boolean
        If d.Populated Then
            ' Single quotes are doubled for the RowFilter expression, so "O'Lab" becomes 'O''Lab'.
            dv.RowFilter = "LabID = '" & Replace(labID, "'", "''") & "'"
            If dv.Count > 0 Then
                ' Only the first matching row is consulted, and a null HasLab counts as 0.
                If u.OverrideNull(dv.Item(0).Item("HasLab"), 0) = 1 Then
                    bHasLab = True
                End If
            End If
        End If
        Return bHasLab
    End Function

    ''' <summary>
    ''' Returns the procedure's return value as is, not a row count.
    ''' </summary>
    Public Function IsFavorite(ByVal ActionID As String, ByVal ActionKey As Integer) As Integer
        d.RemoveParameters()
        d.AddParameter("@ActionID", ActionID)
        d.AddParameter("@ActionKey", ActionKey)
        d.ExecNonQuery("sptAppFavoriteGet")

        Return d.ReturnValue
    End Function

#End Region

    ''' <summary>
    ''' Resolves which WebDAV server to use, in order of priority: the office's server, then the
    ''' company preference, then app settings. Server types of 100 or more are then completed
    ''' through DORLEMEXAmazonWebDAV.
    ''' </summary>
    Public Function GetWebDAVServerOptions(ByVal companyKey As Int64, Optional ByVal officeKey As Int64 = 0) As WebDAVServerOptions
        Dim myDAL As New DAL
        Dim dr As DataRow
        Dim webDavServerKey As Int64
        Dim serverURL As String = ""
        Dim clientFolder As String = ""
        Dim clientSep As String = ""
        Dim projectFolder As String = ""
        Dim projectSep As String = ""
        Dim serverType As WebDAV.ServerType
        Dim alternatePath As String = ""
        Dim userID As String = ""
        Dim password As String = ""
        Dim rootPath As String = ""
        Dim authToken As String = ""

        ' An office key above zero lets the office's server override the company one.
        If officeKey > 0 Then
            myDAL.RemoveParameters()
            myDAL.AddParameter("@OfficeKey", officeKey)
            dr = myDAL.ExecuteDataRow("sptOfficeGet")
            If dr IsNot Nothing Then webDavServerKey = u.OverrideNull(dr.Item("WebDavServerKey"), 0)
        End If

        ' The alternate path always comes from company preferences, whichever source provides the
        ' server.
        dr = GetPreferenceRow(companyKey)
        If dr IsNot Nothing Then
            alternatePath = u.OverrideNull(dr.Item("WebDavAlternatePath"))
            If webDavServerKey = 0 Then webDavServerKey = u.OverrideNull(dr.Item("WebDavServerKey"), 0)
        End If

        Dim serverKey As Int64
        ' Server details and credentials come from the server row only when a key was found.
        ' serverKey is set from that row, so it stays 0 for the app-settings fallback.
        If webDavServerKey > 0 Then
            myDAL.RemoveParameters()
            myDAL.AddParameter("@WebDavServerKey", webDavServerKey)
            dr = myDAL.ExecuteDataRow("sptWebDavServerGet")
            If dr IsNot Nothing Then
                serverURL = u.OverrideNull(dr.Item("URL"))
                clientFolder = u.OverrideNull(dr.Item("ClientFolder"))
                clientSep = u.OverrideNull(dr.Item("ClientSep"))
                projectFolder = u.OverrideNull(dr.Item("ProjectFolder"))
                projectSep = u.OverrideNull(dr.Item("ProjectSep"))
                serverType = CType(u.OverrideNull(dr.Item("Type"), 0), WebDAV.ServerType)
                userID = u.OverrideNull(dr.Item("UserID"))
                password = u.OverrideNull(dr.Item("Password"))
                rootPath = u.OverrideNull(dr.Item("RootPath"))
                authToken = u.OverrideNull(dr.Item("AuthToken"))
                serverKey = u.OverrideNull(dr.Item("WebDavServerKey"), 0)
            End If
        End If

        ' With no key anywhere, app settings supply the folders and separators, the type is forced
        ' to DORLEMEX, and the credentials and root path stay empty.
        If webDavServerKey = 0 Then
            serverURL = u.OverrideBlank(u.GetAppSetting("WebDAVServerURL"))
            clientFolder = u.OverrideBlank(u.GetAppSetting("ClientFolderOption"))
            clientSep = u.OverrideBlank(u.GetAppSetting("ClientFolderSeparator"))
            projectFolder = u.OverrideBlank(u.GetAppSetting("ProjectFolderOption"))
            projectSep = u.OverrideBlank(u.GetAppSetting("ProjectFolderSeparator"))
            serverType = WebDAV.ServerType.DORLEMEX
        End If

        Dim options As New WebDAVServerOptions(serverURL, clientFolder, clientSep, projectFolder, projectSep, serverType, alternatePath, userID, password, rootPath, authToken, serverKey)
        With options
            ' Types of 100 or more get their rootPath replaced by the bucket name and their
            ' serverURL built from the Amazon object's URL and path prefix. This branch depends on
            ' HttpContext.Current being available.
            If Not (.type < 100) Then
                Dim amazonDAV As DORLEMEXAmazonWebDAV
                Dim bucketName As String
                amazonDAV = New DORLEMEXAmazonWebDAV(0, companyKey, HttpContext.Current.Server, options, Nothing)
                bucketName = DORLEMEXAmazonWebDAV.getDORLEMEXBucketName(.type)
                .rootPath = bucketName
                .serverURL = u.EndsWith(amazonDAV.URL, "/") & u.EndsWith(amazonDAV.pathPrefix, "/")
            End If
        End With
        Return options
    End Function

End Class

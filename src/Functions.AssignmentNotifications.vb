' Builds and sends task-assignment notification emails for a project's tasks, in plain text or,
' when the optional HTML option is set, in HTML with escaped field values and per-assignee view
' links. SendAssignmentNotification groups the notification rows by user and sends each user one
' message covering all of that user's tasks, with every task's assignees and allocated hours.
' SendAssignmentNotificationComplete loads the project's task-user rows once and passes them to
' SendAssignmentNotificationCompleteFormat once per task, which sends a separate copy to each
' assignee. SendAssignmentNotificationService sends one plain-text message to every listed address
' about a single task's dates and progress. FormatNoticeText is the shared escaping step used by
' the first two paths.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Imaging
Imports GALTEVIO.Framework.Classes
Imports nsoftware.IPWorksSSL
Imports nsoftware.IPWorksWeb
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Partial Public Class Functions

#Region " Assignment Notifications "
    ''' <summary>
    ''' Notification rows are optionally narrowed to one recipient (lToUserKey &gt; 0) and to the
    ''' given task keys. When the load reports Populated = False or no row survives the filter,
    ''' nothing is sent and nothing is logged.
    ''' </summary>
    Public Sub SendAssignmentNotification(lProjectKey As Long, lToUserKey As Long, sSubject As String, sMessage As String, _
                                            lLoggedUserKey As Long, sLoggedUserEmail As String, iCulture As Integer, companyKey As Long, _
                                            Optional taskKeys As Array = Nothing, Optional sendPlatinumAssignmentEmail As Boolean = False, Optional logAssignmentInDailyFeed As Boolean = True)
        Dim oMail As SMTP
        Dim sRowFilter As String = ""
        Dim dtrNotify As DataRowView
        Dim sMSG As String, sEmail As String
        Dim tblNotify As DataView, TUtbl As DataView
        Dim dtrTU As DataRowView
        Dim hTo As New Collection
        Dim hEmail As New Collection
        Dim lUserKey As Long, lTaskKey As Long, lTaskUserKey As Long
        Dim sAssigned As String, sTU As String, sCurAssigned As String
        Dim sChangeEntry As String
        Dim sProjectNumber As String = ""

        d.RemoveParameters()
        d.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        tblNotify = d.ExecuteDataView("sptTaskGetNotificationList")
        If d.Populated = False Then Return

        ' An independent view over a copy of the full, unfiltered list. Changing its RowFilter and
        ' Sort per task does not disturb the enumeration of tblNotify, and it still shows every
        ' assignee of a task even when tblNotify is narrowed to one recipient.
        TUtbl = tblNotify.Table.Copy.DefaultView

        ' Example: lToUserKey = 5 and taskKeys {10, 11} give "UserKey = 5 and TaskKey IN (10,11)".
        ' With only task keys the leading "and" is left out.
        If lToUserKey > 0 Then
            sRowFilter = "UserKey = " & lToUserKey
        End If
        If taskKeys IsNot Nothing Then
            If taskKeys.Length > 0 Then
                If sRowFilter.Length > 0 Then
                    sRowFilter += " and TaskKey IN ("
                Else
                    sRowFilter += "TaskKey IN ("
                End If
                For x As Integer = 0 To taskKeys.Length - 1
                    sRowFilter &= taskKeys(x)
                    If x < taskKeys.Length - 1 Then
                        sRowFilter += ","
                    End If
                Next
                sRowFilter += ")"
            End If
        End If

        tblNotify.RowFilter = sRowFilter

        ' The UserKey-first sort makes each user's rows contiguous, so the change test below meets
        ' each user exactly once. The Add calls would throw on a repeated key otherwise.
        If tblNotify.Count = 0 Then Return
        'We have records to send out
        tblNotify.Sort = "UserKey, PlanStart"
        ' -1 never equals a real key, so the first row always starts a new user.
        lUserKey = -1

        For Each dtrNotify In tblNotify
            If Not CDbl(lUserKey) = CDbl(u.OverrideNull(dtrNotify("UserKey"))) Then
                lUserKey = u.OverrideNull(dtrNotify("UserKey"))
                hTo.Add(lUserKey, CStr(lUserKey))
                hEmail.Add(u.OverrideNull(dtrNotify("Email"), ""), CStr(lUserKey))
            End If
        Next

        ' A blank or invalid sender address is replaced with a fixed fallback address so every
        ' message has a valid From.
        sEmail = u.OverrideBlank(sLoggedUserEmail, "")
        If Not u.ValidateEMail(sEmail) Then
            sEmail = "system@notify.example"
        End If

        'Spin through the users and sendto each user. 
        For Each lUserKey In hTo
            ' The filter is rebuilt per recipient and always begins with the UserKey clause. The
            ' task-key list is appended with " and " exactly as in the first filter.
            sRowFilter = "UserKey = " & lUserKey
            If taskKeys IsNot Nothing Then
                If taskKeys.Length > 0 Then
                    If sRowFilter.Length > 0 Then
                        sRowFilter += " and TaskKey IN ("
                    End If
                    For x As Integer = 0 To taskKeys.Length - 1
                        sRowFilter &= taskKeys(x)
                        If x < taskKeys.Length - 1 Then
                            sRowFilter += ","
                        End If
                    Next
                    sRowFilter += ")"
                End If
            End If
            tblNotify.RowFilter = sRowFilter
            ' Both collections are keyed by the user key as a string, matching how they were
            ' filled above.
            sTU = hEmail(lUserKey.ToString)
            ' Users whose stored address fails validation get no message and no daily-feed log
            ' entry.
            If u.ValidateEMail(sTU) Then
                oMail = New SMTP(companyKey)
                oMail.AddTo(sTU)
                oMail.Subject = sSubject
                oMail.From = sEmail

                sMSG = ""
                sChangeEntry = ""
                ' Each of the recipient's tasks adds one block to the same message and one line to
                ' sChangeEntry.
                For Each dtrNotify In tblNotify
                    lTaskKey = dtrNotify("TaskKey")
                    sProjectNumber = dtrNotify("ProjectNumber")
                    ' Lists every assignee of this task, sorted by first name, from the unfiltered
                    ' copy.
                    TUtbl.RowFilter = "TaskKey = " & lTaskKey
                    sAssigned = ""
                    sCurAssigned = ""
                    TUtbl.Sort = "FirstName"
                    If TUtbl.Count > 0 Then
                        For Each dtrTU In TUtbl
                            ' This overwrites the outer loop variable. The outer For Each takes
                            ' its next value from hTo on each pass, so the overwrite only matters
                            ' for the comparison further down in this pass.
                            lUserKey = dtrTU("UserKey")
                            lTaskUserKey = dtrTU("TaskUserKey")
                            Dim hrsQuery As String = "select Hours from tTaskUser where TaskKey = " & lTaskKey & " and UserKey = " & lUserKey & " and TaskUserKey = " & lTaskUserKey
                            ' A null Hours result becomes 0, giving text such as "Ann Lee - Hours
                            ' Allocated: 0".
                            Dim hrs As Double = u.OverrideNull(d.ExecScalar(CommandType.Text, hrsQuery), 0.0)
                            sTU = u.OverrideNull(dtrTU("FirstName"), "") & " " & u.OverrideNull(dtrTU("LastName"), "") & " - Hours Allocated: " & hrs
                            ' In the message body each assignee gets an indented line,
                            ' HTML-escaped in HTML mode. The change-log text further down keeps
                            ' the unescaped names joined by commas.
                            sAssigned = sAssigned & "   " & FormatNoticeText(sTU, sendPlatinumAssignmentEmail) & vbCrLf
                            If sCurAssigned.Length > 0 Then
                                sCurAssigned += ", "
                            End If
                            sCurAssigned += sTU
                            If sendPlatinumAssignmentEmail AndAlso lUserKey = CLng(dtrNotify("UserKey")) Then
                                Dim enId As String = u.Encrypt("aid=projects.production.assignment&k=" & u.OverrideNull(dtrTU("TaskUserKey"), 0), True)
                                Dim installLocation As String
                                ' A setting value of DEVELOPMENT, compared case-insensitively,
                                ' sends links to the local host. Otherwise the public site address
                                ' is used, with a trailing slash ensured before "platinum".
                                If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                                    installLocation = "http://localhost/WJAPP?QS=" & enId
                                Else
                                    installLocation = u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum?QS=" & enId
                                End If
                                ' The link goes after the recipient's own line and carries that
                                ' assignee's TaskUserKey, so the recipient gets only a link of
                                ' their own.
                                sAssigned += "<a href='" & installLocation & "'>Click here to view your assignment</a><br><br>"
                            End If
                        Next
                    End If
                    ' The caller's message and the project line appear only once, at the top,
                    ' before the first task block.
                    If sMSG.Length = 0 Then
                        sMSG = sMessage & vbCrLf & vbCrLf
                        sMSG += FormatNoticeText(u.OverrideNull(dtrNotify("ProjectNumber")).Trim & " - " & u.OverrideNull(dtrNotify("ProjectName")).Trim, sendPlatinumAssignmentEmail) & vbCrLf
                    End If
                    ' The task heading is "TaskID - TaskName" when an ID exists, otherwise just
                    ' the name.
                    If Len(u.OverrideNull(dtrNotify("TaskID"), "")) > 0 Then
                        sMSG += vbCrLf & FormatNoticeText(u.OverrideNull(dtrNotify("TaskID")).Trim & " - " & u.OverrideNull(dtrNotify("TaskName")).Trim, sendPlatinumAssignmentEmail) & vbCrLf
                        sChangeEntry += "Task: " & u.OverrideNull(dtrNotify("TaskID")).Trim & " - " & u.OverrideNull(dtrNotify("TaskName"))
                    Else
                        sMSG += vbCrLf & FormatNoticeText(u.OverrideNull(dtrNotify("TaskName")).Trim, sendPlatinumAssignmentEmail) & vbCrLf
                        sChangeEntry += "Task: " & u.OverrideNull(dtrNotify("TaskName"))
                    End If
                    ' Only the values pass through FormatNoticeText. The "Due :" label is literal
                    ' text.
                    sMSG += "Due : " & FormatNoticeText(u.ToLocalDate(u.OverrideNull(dtrNotify("PlanComplete"), ""), iCulture) & "   " & u.OverrideNull(dtrNotify("DueBy")), sendPlatinumAssignmentEmail) & vbCrLf
                    If Len(u.OverrideNull(dtrNotify("Description"), "")) > 0 Then
                        sMSG += vbCrLf & FormatNoticeText(u.OverrideNull(dtrNotify("Description"), "").Replace(vbLf, vbCrLf), sendPlatinumAssignmentEmail) & vbCrLf & vbCrLf
                    End If
                    sMSG += "Assigned To" & vbCrLf & sAssigned
                    sChangeEntry += " - Assigned To: " & sCurAssigned & vbCrLf
                Next

                ' CRLFs become <br> only after escaping, so the line breaks survive in HTML while
                ' the escaped text does not add markup.
                If sendPlatinumAssignmentEmail Then
                    sMSG = sMSG.Replace(vbCrLf, "<br>")
                    oMail.SetHTMLBody(sMSG)
                Else
                    oMail.Body = sMSG
                End If

                oMail.SendMail()
                ' One entry is logged per sent message. It uses the project number from the last
                ' task row processed for that recipient.
                If logAssignmentInDailyFeed = True Then
                    Me.LogEvent(lLoggedUserKey, "Project", lProjectKey, "Sent Notification", lProjectKey, sChangeEntry, sProjectNumber, "", 0)
                End If
                oMail = Nothing

            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends each assignee of one task their own copy of the same summary. Only the appended view
    ''' link differs, and it is keyed by that assignee's TaskUserKey.
    ''' </summary>
    Private Sub SendAssignmentNotificationCompleteFormat(lTaskKey As Long, dv As DataView, sSubject As String, sMessage As String, _
                                            lLoggedUserKey As Long, sLoggedUserEmail As String, iCulture As Integer, _
                                            companyKey As Long, sendPlatinumAssignmentEmail As Boolean)
        Dim oMail As SMTP
        Dim sAssigned As String = ""
        Dim sName As String
        Dim sMSG As String
        Dim dtr As DataRowView = Nothing
        Dim sFromEmail As String
        Dim userEmailTaskUserKeys As New Hashtable

        ' This sets the filter and sort on the caller's shared view. Each call re-filters it to
        ' its own task, so leftover state from a previous task does not carry over.
        dv.RowFilter = "TaskKey = " & lTaskKey
        If dv.Count = 0 Then Return
        dv.Sort = "FirstName"

        ' Every assignee is listed by name, but only rows with a valid email become recipients.
        For Each dtr In dv
            sName = u.OverrideNull(dtr("FirstName"), "") & " " & u.OverrideNull(dtr("LastName"), "")
            sAssigned += "   " & FormatNoticeText(sName, sendPlatinumAssignmentEmail) & vbCrLf
            If u.ValidateEMail(u.OverrideNull(dtr("Email"))) Then
                'If it's a good email, then let's add it to our hash table and use the 
                'taskUserKey as a key so we only add it once and don't get duplicates if 
                'the same person shows up more than once in the dv
                userEmailTaskUserKeys.Add(dtr("TaskUserKey"), dtr("Email"))
            End If
        Next

        sFromEmail = u.OverrideBlank(sLoggedUserEmail, "")
        If Not u.ValidateEMail(sFromEmail) Then
            sFromEmail = "system@notify.example"
        End If

        ' dtr still holds the last row from the loop. Every row matches the same TaskKey, so the
        ' project and task fields taken from it apply to the whole message.
        sMSG = sMessage & vbCrLf & vbCrLf
        sMSG += FormatNoticeText(u.OverrideNull(dtr("ProjectNumber"), "") & " - " & u.OverrideNull(dtr("ProjectName"), ""), sendPlatinumAssignmentEmail) & vbCrLf
        If Len(u.OverrideNull(dtr("TaskID"), "")) > 0 Then
            sMSG += FormatNoticeText(u.OverrideNull(dtr("TaskID"), "") & " - " & u.OverrideNull(dtr("TaskName"), ""), sendPlatinumAssignmentEmail) & vbCrLf
        Else
            sMSG += FormatNoticeText(u.OverrideNull(dtr("TaskName"), ""), sendPlatinumAssignmentEmail) & vbCrLf
        End If

        sMSG += "Due : " & FormatNoticeText(u.ToLocalDate(u.OverrideNull(dtr("PlanComplete"), ""), iCulture) & "   " & u.OverrideNull(dtr("DueBy")), sendPlatinumAssignmentEmail) & vbCrLf

        If Len(u.OverrideNull(dtr("Description"), "")) > 0 Then
            sMSG += vbCrLf & FormatNoticeText(u.OverrideNull(dtr("Description"), "").Replace(vbLf, vbCrLf), sendPlatinumAssignmentEmail) & vbCrLf & vbCrLf
        End If

        sMSG += "Assigned To " & vbCrLf & sAssigned

        '1/31/2018 - Changed this to send an email per person assigned instead of one email which could have lots of recipients and be very large
        For Each de As DictionaryEntry In userEmailTaskUserKeys
            Dim body As String = ""
            If sendPlatinumAssignmentEmail Then
                ' de.Key is the assignee's TaskUserKey, so each recipient's link opens their own
                ' assignment.
                Dim enId As String = u.Encrypt("aid=projects.production.assignment&k=" & de.Key, True)
                body = "<a href='"
                If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                    body += "http://localhost/WJAPP?QS=" & enId
                Else
                    body += u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum?QS=" & enId
                End If
                body += "'>Click here to view your assignment</a><br><br>"
            End If

            oMail = New SMTP(companyKey)
            oMail.Subject = sSubject
            oMail.From = sFromEmail
            oMail.AddTo(de.Value)
            If sendPlatinumAssignmentEmail Then
                ' Only the shared text is converted. The link block is appended afterwards and
                ' already carries its own <br> tags.
                sMSG = sMSG.Replace(vbCrLf, "<br>")
                oMail.SetHTMLBody(sMSG & body)
            Else
                oMail.Body = sMSG & body
            End If

            oMail.SendMail()
            oMail = Nothing
        Next

    End Sub

    ''' <summary>
    ''' oSched is typed Object, so GetNotificationDV is bound at run time. A caller that passes
    ''' hAlreadySent across several calls keeps each TaskKey from being notified twice. Each task
    ''' sent here is added to the table.
    ''' </summary>
    Public Sub SendAssignmentNotificationComplete(lProjectKey As Long, lTaskKey As Long, sSubject As String, sMessage As String, _
                                            lLoggedUserKey As Long, sLoggedUserEmail As String, iCulture As Integer, _
                                            companyKey As Long, ByRef oSched As Object, Optional ByRef hAlreadySent As System.Collections.Hashtable = Nothing, Optional sendPlatinumAssignmentEmail As Boolean = False)
        Dim tblNotify As DataView = oSched.GetNotificationDV(lProjectKey, lTaskKey)
        Dim dtrNotify As DataRowView
        Dim dv As DataView
        Dim sSQL As String
        Dim lTU_Task As Long

        ' Returns early if the scheduler gives no list or if the project's task-user rows come
        ' back with Populated = False.
        If tblNotify Is Nothing Then Return
        d.RemoveParameters()
        ' All task-user rows for the project are loaded once and reused for every task. The format
        ' routine filters them per task.
        sSQL = "SELECT * FROM vTaskUser (NOLOCK) WHERE ProjectKey = " & lProjectKey
        dv = d.ExecuteDataView(CommandType.Text, sSQL)
        If d.Populated = False Then Return

        ' A task that appears in several notification rows is sent once per row, unless
        ' hAlreadySent is given to filter out repeats.
        For Each dtrNotify In tblNotify
            lTU_Task = u.OverrideNull(dtrNotify("TaskKey"), 0)
            If hAlreadySent IsNot Nothing Then
                If Not hAlreadySent.ContainsKey(lTU_Task) Then
                    SendAssignmentNotificationCompleteFormat(lTU_Task, dv, sSubject, sMessage, lLoggedUserKey, sLoggedUserEmail, iCulture, companyKey, sendPlatinumAssignmentEmail)
                    hAlreadySent.Add(lTU_Task, lTU_Task)
                End If
            Else
                SendAssignmentNotificationCompleteFormat(lTU_Task, dv, sSubject, sMessage, lLoggedUserKey, sLoggedUserEmail, iCulture, companyKey, sendPlatinumAssignmentEmail)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sends a single plain-text message about one task. Every valid address from the assignment
    ''' notify list goes on the same To line.
    ''' </summary>
    Public Sub SendAssignmentNotificationService(lProjectKey As Long, lTaskKey As Long, sSubject As String, sMessage As String, _
                                            lLoggedUserKey As Long, sLoggedUserEmail As String, iCulture As Integer, companyKey As Long, _
                                            Optional bOnlyIfComplete As Boolean = False)
        Dim dv As DataView
        Dim dtr As DataRowView
        Dim dtrT As DataRow
        Dim sFromEmail As String
        Dim oMail As SMTP
        Dim bSend As Boolean
        Dim sMSG As String
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", lProjectKey)
        d.AddParameter("@TaskKey", lTaskKey)

        dv = d.ExecuteDataView("sptTaskAssignmentGetNotifyList")
        If d.Populated = False Then Return

        d.RemoveParameters()
        d.AddParameter("@TaskKey", lTaskKey)
        dtrT = d.ExecuteDataRow("sptTaskGet")
        If d.Populated = False Then Return

        ' With bOnlyIfComplete set, any PercComp other than 100 sends nothing. A null PercComp
        ' counts as 0.
        If bOnlyIfComplete Then
            'Make sure task is complete
            If u.OverrideNull(dtrT("PercComp"), 0) <> 100 Then Return
        End If

        ' The message is created before any recipient is known. If the loop finds no valid
        ' address, bSend stays False and the method returns without sending.
        oMail = New SMTP(companyKey)

        For Each dtr In dv
            'Verify email
            If u.ValidateEMail(u.OverrideNull(dtr("Email"))) Then
                oMail.AddTo(u.OverrideNull(dtr("Email")))
                bSend = True
            End If
        Next

        'If No emails - return
        If bSend = False Then Return

        oMail.Subject = sSubject

        'Set From Email
        sFromEmail = u.OverrideBlank(sLoggedUserEmail, "")
        If Not u.ValidateEMail(sFromEmail) Then
            sFromEmail = "system@notify.example"
        End If
        oMail.From = sFromEmail

        'Done with Email, now on to all the details.
        sMSG = sMessage & vbCrLf & vbCrLf
        sMSG += u.OverrideNull(dtrT("ProjectNumber"), "") & " - " & u.OverrideNull(dtrT("ProjectName"), "") & vbCrLf
        If Len(u.OverrideNull(dtrT("TaskID"), "")) > 0 Then
            sMSG += u.OverrideNull(dtrT("TaskID"), "") & " - " & u.OverrideNull(dtrT("TaskName"), "") & vbCrLf
        Else
            sMSG += u.OverrideNull(dtrT("TaskName"), "") & vbCrLf
        End If
        ' Each date is shown in the caller's culture. The padded labels keep the colons aligned in
        ' plain text.
        sMSG += "Plan Start Date      : " & u.ToLocalDate(dtrT("PlanStart"), iCulture) & vbCrLf
        sMSG += "Plan Complete Date   : " & u.ToLocalDate(dtrT("PlanComplete"), iCulture) & vbCrLf
        sMSG += "Actual Start Date    : " & u.ToLocalDate(dtrT("ActStart"), iCulture) & vbCrLf
        sMSG += "Actual Complete Date : " & u.ToLocalDate(dtrT("ActComplete"), iCulture) & vbCrLf
        sMSG += "% Complete           : " & u.OverrideNull(dtrT("PercComp"), 0) & "%" & vbCrLf
        If Len(u.OverrideNull(dtrT("Description"), "")) > 0 Then
            sMSG += u.OverrideNull(dtrT("Description"), "") & vbCrLf
        End If
        ' Comments always follow a blank line, even when they are empty.
        sMSG += vbCrLf & u.OverrideNull(dtrT("Comments")) & vbCrLf

        oMail.Body = sMSG

        oMail.SendMail()
        oMail = Nothing

    End Sub

    Private Function FormatNoticeText(sText As String, bHtml As Boolean) As String
        If bHtml Then
            Return HttpUtility.HtmlEncode(sText)
        End If
        Return sText
    End Function

#End Region
End Class

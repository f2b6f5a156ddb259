Namespace Common
''' <summary>
''' The approval e-mail pages (web/platinum/emails/review_*.aspx) whose output ApprovalProcessV2 sends as the
''' mail body: Details names the recipient, the step, the rounds' deliverables (RoundKeys) and the link's
''' expiry; each page's own text and its [MESSAGE] placeholder stand around it.
''' </summary>
Public Class ReviewEmailPage
    Inherits System.Web.UI.Page

    Protected Details As System.Web.UI.WebControls.Literal

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim u As New Utilities
        Dim f As New Functions
        Dim q As System.Collections.Specialized.NameValueCollection = Request.QueryString
        Dim html As String = "<p>" & HttpUtility.HtmlEncode(f.UserName(u.OverrideBlank(q("NotifyUserKey"), u.OverrideBlank(q("UserKey"), 0, ""), ""))) & ",</p>"
        Dim drStep As DataRow = f.GetRoundStepDetail(u.OverrideBlank(q("ApprovalStepKey"), 0, ""))
        If drStep IsNot Nothing Then html &= "<p>" & HttpUtility.HtmlEncode(u.OverrideNull(drStep("Subject"))) & "</p>"
        html &= "<ul>"
        For Each roundKey As String In u.OverrideBlank(q("RoundKeys")).Split(","c)
            Dim drRound As DataRow = f.GetRound(u.OverrideBlank(roundKey, 0, ""))
            If drRound IsNot Nothing Then html &= "<li>" & HttpUtility.HtmlEncode(u.OverrideNull(drRound("DeliverableName"))) & "</li>"
        Next
        Details.Text = html & "</ul><p>This link expires " & HttpUtility.HtmlEncode(u.OverrideBlank(q("ExpiresTime"))) & ".</p>"
        MyBase.OnLoad(e)
    End Sub

End Class
End Namespace

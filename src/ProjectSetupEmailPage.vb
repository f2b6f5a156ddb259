''' <summary>
''' The project status e-mail page (web/platinum/emails/project_setup.aspx) whose output
''' Functions.NotifyProjectStatusUsers sends as the mail body, from the query it encrypts (Utilities.EncryptQS):
''' Details names the project, its status before (OldStatusName) and now, and the user who changed it.
''' </summary>
Public Class ProjectSetupEmailPage
    Inherits System.Web.UI.Page

    Protected Details As System.Web.UI.WebControls.Literal

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim u As New Utilities
        Dim f As New Functions
        Dim q As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(u.Decrypt(Request.Url.Query.TrimStart("?"c), True))
        Dim projectKey As Long = u.OverrideBlank(q("ProjectKey"), 0, "")
        Dim drProject As DataRow = f.GetProjectRow(projectKey)
        Dim newStatus As String = If(drProject Is Nothing, "Unknown", f.GetProjectStatus(u.OverrideNull(drProject("ProjectStatusKey"), 0)))
        Details.Text = "<p>" & HttpUtility.HtmlEncode(f.GetProjectName(projectKey)) & "</p><p>Prior Status: " &
            HttpUtility.HtmlEncode(u.OverrideBlank(q("OldStatusName"))) & "<br />Current Status: " & HttpUtility.HtmlEncode(newStatus) &
            "</p><p>Changed by " & HttpUtility.HtmlEncode(f.UserName(u.OverrideBlank(q("UserKey"), 0, ""))) & "</p>"
        MyBase.OnLoad(e)
    End Sub

End Class

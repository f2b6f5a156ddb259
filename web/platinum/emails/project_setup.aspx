<%@ Page Inherits="GALTEVIO.Framework.ProjectSetupEmailPage" %>
<html><body>
<p>A project's status was updated.</p>
<asp:Literal ID="Details" runat="server" />
</body></html>

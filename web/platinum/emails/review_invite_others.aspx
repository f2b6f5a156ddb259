<%@ Page Inherits="GALTEVIO.Framework.Common.ReviewEmailPage" %>
<html><body>
<asp:Literal ID="Details" runat="server" />
<p>You are invited to review these deliverables.</p>
<p>[MESSAGE]</p>
</body></html>

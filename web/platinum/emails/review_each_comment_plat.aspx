<%@ Page Inherits="GALTEVIO.Framework.Common.ReviewEmailPage" %>
<html><body>
<asp:Literal ID="Details" runat="server" />
<p>A comment was added on these deliverables.</p>
<p>[MESSAGE]</p>
</body></html>

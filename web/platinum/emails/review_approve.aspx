<%@ Page Inherits="GALTEVIO.Framework.Common.ReviewEmailPage" %>
<html><body>
<asp:Literal ID="Details" runat="server" />
<p>These deliverables wait for your approval.</p>
<p>[MESSAGE]</p>
</body></html>

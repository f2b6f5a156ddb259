<%@ Application Inherits="GALTEVIO.Framework.WJApplication" %>

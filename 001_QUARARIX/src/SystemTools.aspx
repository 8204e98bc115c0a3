<%@ Page Language="c#" AutoEventWireup="false" Inherits="QUARARIX.SystemTools" %>
<html>
<head><title>SystemTools</title></head>
<body>
<form id="SystemTools" method="post" runat="server">
<asp:LinkButton id="LinkButton1" runat="server">on</asp:LinkButton>
<asp:LinkButton id="LinkButton2" runat="server">off</asp:LinkButton>
</form>
</body>
</html>

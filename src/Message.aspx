<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Message" %>
<html>
<head runat="server"><title>Message</title></head>
<body>
<form id="form1" runat="server">
    <asp:Literal ID="litMessage" runat="server"></asp:Literal>
</form>
</body>
</html>

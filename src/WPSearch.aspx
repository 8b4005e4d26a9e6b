<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.WPSearch" %>
<html>
<head runat="server"><title>WPSearch</title></head>
<body>
<form id="form1" runat="server">
    <asp:Panel ID="Panel1" runat="server"></asp:Panel>
    <asp:Button ID="Button1" runat="server" Text="Button"></asp:Button>
</form>
</body>
</html>

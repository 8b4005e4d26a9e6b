<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TestBuildRGDA" %>
<html>
<head runat="server"><title>TestBuildRGDA</title></head>
<body>
<form id="form1" runat="server">
    <asp:Button ID="Button1" runat="server" Text="Button"></asp:Button>
    <asp:Label ID="Label1" runat="server"></asp:Label>
</form>
</body>
</html>

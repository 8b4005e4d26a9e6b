<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.MobileSearch" %>
<html>
<head runat="server"><title>MobileSearch</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="litScript" runat="server"></asp:Literal>
    <asp:TextBox ID="txtName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTelMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtOrg" runat="server"></asp:TextBox>
    <asp:Button ID="btnSearch" runat="server" Text="Search"></asp:Button>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Literal ID="litResults" runat="server"></asp:Literal>
</form>
</body>
</html>

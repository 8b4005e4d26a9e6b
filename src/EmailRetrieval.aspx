<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EmailRetrieval" %>
<html>
<head runat="server"><title>EmailRetrieval</title></head>
<body>
<form id="Form1" runat="server">
    <asp:CheckBox ID="chkUserName" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkPwd" runat="server"></asp:CheckBox>
    <asp:Label ID="lblMsg" runat="server"></asp:Label>
    <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
    <asp:Button ID="btnSearch" runat="server" Text="Search"></asp:Button>
    <asp:Label ID="lblErrMsgs" runat="server"></asp:Label>
    <asp:HyperLink ID="hpBack" runat="server"></asp:HyperLink>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.test" %>
<html>
<head runat="server"><title>test</title></head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:TextBox ID="txtRole" runat="server" AutoPostBack="True"></asp:TextBox>
    <asp:DropDownList ID="ddlRole" runat="server" AutoPostBack="True" Visible="False" DataTextField="DisplayName" DataValueField="RoleID"></asp:DropDownList>
    <input type="hidden" id="hRoleID" runat="server" />
</form>
</body>
</html>

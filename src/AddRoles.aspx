<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.AddRoles" %>
<html>
<head runat="server"><title>Add Role</title></head>
<body>
<form id="form1" runat="server">
    Role name: <asp:TextBox ID="txtRoleName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfv" runat="server" ControlToValidate="txtRoleName" ErrorMessage="Please enter a role name" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Button ID="btnAdd" runat="server" Text="Add" />
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Profile" %>
<html>
<head runat="server"><title>Profile</title></head>
<body>
<form id="form1" runat="server">
    <asp:LinkButton ID="lbnUpdate" runat="server"></asp:LinkButton>
    <asp:Label ID="lblName" runat="server"></asp:Label>
    <asp:TextBox ID="txtName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDescription" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtType" runat="server"></asp:TextBox>
    <asp:Label ID="lblLeaders" runat="server"></asp:Label>
    <asp:TextBox ID="txtLeaders" runat="server"></asp:TextBox>
    <div id="ifProfile" runat="server"></div>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

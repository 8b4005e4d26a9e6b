<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LSResult" %>
<html>
<head runat="server"><title>LSResult</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server"></asp:LinkButton>
    <asp:DataGrid ID="dgResult" runat="server"></asp:DataGrid>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

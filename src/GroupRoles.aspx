<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupRoles" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>GroupRoles</title></head>
<body>
<form id="form1" runat="server">
    <asp:Literal ID="lit" runat="server"></asp:Literal>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:LinkButton ID="lnkEveryone" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lnkGetCount" runat="server"></asp:LinkButton>
    <asp:DataGrid ID="dgRoleNames" runat="server"></asp:DataGrid>
    <igs:RedirectLinkButton ID="rlbtnAddRoles" runat="server"></igs:RedirectLinkButton>
    <asp:Label ID="lblCurrentRole" runat="server"></asp:Label>
    <asp:Panel ID="pnlAssignRole" runat="server"></asp:Panel>
    <dv:draraVelPickerACTB ID="txtRoleID" runat="server"></dv:draraVelPickerACTB>
    <asp:DropDownList ID="ddlRoles" runat="server"></asp:DropDownList>
    <asp:Button ID="btnAssign" runat="server"></asp:Button>
    <asp:Label ID="lblNoRecords" runat="server"></asp:Label>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server"></asp:LinkButton>
    <asp:Panel ID="pnlRoles" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgRoles" runat="server"></asp:DataGrid>
</form>
</body>
</html>

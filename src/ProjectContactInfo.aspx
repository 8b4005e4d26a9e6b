<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ProjectContactInfo" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<html>
<head runat="server"><title>ProjectContactInfo</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectButton ID="btnNewContact" runat="server"></igs:RedirectButton>
    <asp:Label ID="lblProjectID" runat="server"></asp:Label>
    <pj:iProjectPickerTextBox ID="txtProjectID" runat="server"></pj:iProjectPickerTextBox>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblFilter" runat="server"></asp:Label>
    <asp:Panel ID="pnlFilter" runat="server"></asp:Panel>
    <asp:DropDownList ID="ddlShow" runat="server"></asp:DropDownList>
    <asp:Button ID="btnRefresh" runat="server"></asp:Button>
    <asp:RadioButton ID="rbnProjectSelect" runat="server"></asp:RadioButton>
    <asp:RadioButton ID="rbnPersonalSelect" runat="server"></asp:RadioButton>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server"></asp:LinkButton>
    <asp:DataGrid ID="dgContactStatus" runat="server"></asp:DataGrid>
    <input type="hidden" id="hRID" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" />
</form>
</body>
</html>

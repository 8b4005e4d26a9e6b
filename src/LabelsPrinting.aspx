<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LabelsPrinting" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>LabelsPrinting</title></head>
<body>
<form id="Form1" runat="server">
    <ic:iDropDownList ID="ddlSettings" runat="server"></ic:iDropDownList>
    <asp:Button ID="btnSaveSettings" runat="server"></asp:Button>
    <asp:Button ID="btnRefresh" runat="server"></asp:Button>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnSetDefault" runat="server"></asp:LinkButton>
    <ic:iDropDownList ID="ddlTagNames" runat="server"></ic:iDropDownList>
    <asp:DropDownList ID="ddlPageSize" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlOrientation" runat="server"></asp:DropDownList>
    <asp:CheckBox ID="cbxGrid" runat="server"></asp:CheckBox>
    <asp:TextBox ID="txtMTop" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMLeft" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtWidth" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtHeight" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFontSize" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtHPad" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtVPad" runat="server"></asp:TextBox>
    <asp:CheckBox ID="cbxBorder" runat="server"></asp:CheckBox>
    <asp:TextBox ID="txtRows" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCols" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtHSpace" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtVSpace" runat="server"></asp:TextBox>
    <div id="frmLabels" runat="server"></div>
    <input type="hidden" id="hFileName" runat="server" />
    <input type="hidden" id="hHaveChanged" runat="server" />
</form>
</body>
</html>

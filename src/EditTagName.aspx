<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EditTagName" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>EditTagName</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblLabel" runat="server"></asp:Label>
    <asp:Label ID="lblTagName" runat="server"></asp:Label>
    <asp:TextBox ID="txtTagName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvTagName" runat="server" ControlToValidate="txtTagName" Display="Dynamic"></asp:RequiredFieldValidator>
    <table><tr><td id="tdRoleLabel" runat="server"></td></tr></table>
    <table><tr><td id="tdRoleField" runat="server"></td></tr></table>
    <asp:TextBox ID="txtRoles" runat="server"></asp:TextBox>
    <table><tr><td id="tdRoleExtra" runat="server"></td></tr></table>
    <table><tr><td id="tdBitMaskLabel" runat="server"></td></tr></table>
    <table><tr><td id="tdBitMaskField" runat="server"></td></tr></table>
    <asp:CheckBoxList ID="chkbitmask" runat="server"></asp:CheckBoxList>
    <table><tr><td id="tdBitMaskExtra" runat="server"></td></tr></table>
    <asp:TextBox ID="txtDepth" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDispOrder" runat="server"></asp:TextBox>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsAdd" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server"></asp:Button>
    <asp:DataGrid ID="dgFieldNames" runat="server"></asp:DataGrid>
    <asp:Repeater ID="rptTargetMod" runat="server"></asp:Repeater>
    <ic:iCheckBoxList ID="cblSecGroups" runat="server"></ic:iCheckBoxList>
    <asp:DropDownList ID="ddlTargetMod" runat="server"></asp:DropDownList>
    <input type="hidden" id="hTM" runat="server" />
    <input type="hidden" id="hPrevCheckStatus" runat="server" />
    <igs:TargetPickerTextBox ID="txtSecurityTarget" runat="server"></igs:TargetPickerTextBox>
    <igs:TargetPickerTextBox ID="txtEditTarget" runat="server"></igs:TargetPickerTextBox>
    <igs:TargetPickerTextBox ID="txtViewTarget" runat="server"></igs:TargetPickerTextBox>
</form>
</body>
</html>

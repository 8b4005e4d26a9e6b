<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LoginDetails" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>LoginDetails</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:TextBox ID="txtUsername2" runat="server"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtPwd2" Display="Dynamic" Operator="DataTypeCheck" Type="String"></asp:CompareValidator>
    <asp:TextBox ID="txtPwd2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCfmPwd2" runat="server"></asp:TextBox>
    <ic:SingleClickButton ID="btnSave" runat="server"></ic:SingleClickButton>
    <input type="hidden" id="hLID" runat="server" />
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:CheckBox ID="cbxUsername" runat="server"></asp:CheckBox>
    <asp:RequiredFieldValidator ID="rfvUsername" runat="server" ControlToValidate="txtUsername2" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:RequiredFieldValidator ID="rfvPwd" runat="server" ControlToValidate="txtPwd2" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:DropDownList ID="ddlStatus" runat="server"></asp:DropDownList>
    <table><tr id="trStatus" runat="server"><td></td></tr></table>
</form>
</body>
</html>

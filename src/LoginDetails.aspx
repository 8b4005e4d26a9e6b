<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LoginDetails" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>LoginDetails</title>
<script type="text/javascript">function SetUsernameReadonly(b) { document.getElementById('txtUsername2').readOnly = !b; }</script></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblError" runat="server" EnableViewState="false"></asp:Label>
    <asp:TextBox ID="txtUsername2" runat="server"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtCfmPwd2" ControlToCompare="txtPwd2" Display="Dynamic" ErrorMessage="The passwords do not match."></asp:CompareValidator>
    <asp:TextBox ID="txtPwd2" runat="server" TextMode="Password"></asp:TextBox>
    <asp:TextBox ID="txtCfmPwd2" runat="server" TextMode="Password"></asp:TextBox>
    <ic:SingleClickButton ID="btnSave" runat="server" Text="Save"></ic:SingleClickButton>
    <input type="hidden" id="hLID" runat="server" />
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:CheckBox ID="cbxUsername" runat="server"></asp:CheckBox>
    <asp:RequiredFieldValidator ID="rfvUsername" runat="server" ControlToValidate="txtUsername2" Display="Dynamic" ErrorMessage="Please enter a username."></asp:RequiredFieldValidator>
    <asp:RequiredFieldValidator ID="rfvPwd" runat="server" ControlToValidate="txtPwd2" Display="Dynamic" ErrorMessage="Please enter a password."></asp:RequiredFieldValidator>
    <asp:DropDownList ID="ddlStatus" runat="server"><asp:ListItem Value="A">Active</asp:ListItem><asp:ListItem Value="D">Disabled</asp:ListItem><asp:ListItem Value="V">Pending verification</asp:ListItem></asp:DropDownList>
    <table><tr id="trStatus" runat="server"><td></td></tr></table>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Profile1" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>Profile1</title></head>
<body>
<form id="formsignup" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <asp:Label ID="lblMessage" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:RegularExpressionValidator ID="revPEmail" runat="server" ControlToValidate="txtEmail" Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfvUsername" runat="server" ControlToValidate="txtEmail" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPassword" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtRePassword" runat="server"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="ddlTitle" Display="Dynamic" Operator="DataTypeCheck" Type="String"></asp:CompareValidator>
    <asp:CompareValidator ID="Comparevalidator1" runat="server" ControlToValidate="ddlTitle" Display="Dynamic" Operator="DataTypeCheck" Type="String"></asp:CompareValidator>
    <asp:RegularExpressionValidator ID="MinCharsLength" runat="server" ControlToValidate="ddlTitle" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
    <asp:DropDownList ID="ddlTitle" runat="server"></asp:DropDownList>
    <asp:RequiredFieldValidator ID="rfFirstName" runat="server" ControlToValidate="txtFirstName" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfLastname" runat="server" ControlToValidate="txtLastName" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfNRIC" runat="server" ControlToValidate="txtIC" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtIC" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP4" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP3" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP2" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfAddress" runat="server" ControlToValidate="txtCity" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCountry" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfPostalcode" runat="server" ControlToValidate="txtPostalCode" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtPostalCode" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel1" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfMobile" runat="server" ControlToValidate="txtMobile" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFax" runat="server"></asp:TextBox>
    <asp:Button ID="btnSubmit" runat="server"></asp:Button>
</form>
</body>
</html>

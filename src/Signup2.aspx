<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Signup" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>Signup</title></head>
<body>
<form id="formSignup" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <asp:Image ID="Image1" runat="server"></asp:Image>
    <asp:Image ID="Image2" runat="server"></asp:Image>
    <asp:Label ID="lblMessage" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:RequiredFieldValidator ID="rfvUsername" runat="server" ControlToValidate="Email" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="Email" runat="server"></asp:TextBox>
    <asp:TextBox ID="Password" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtRetypePassword" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvPwd" runat="server" ControlToValidate="ddlTitle" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="ddlTitle" Display="Dynamic" Operator="DataTypeCheck" Type="String"></asp:CompareValidator>
    <asp:RegularExpressionValidator ID="MinCharsLength" runat="server" ControlToValidate="ddlTitle" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
    <asp:DropDownList ID="ddlTitle" runat="server"></asp:DropDownList>
    <asp:RequiredFieldValidator ID="rfFirstName" runat="server" ControlToValidate="txtFirstName" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfLastname" runat="server" ControlToValidate="txtLastName" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfNRIC" runat="server" ControlToValidate="txtNRIC" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtNRIC" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:Button ID="btnSignup" runat="server"></asp:Button>
    <asp:Label ID="Label1" runat="server"></asp:Label>
</form>
</body>
</html>

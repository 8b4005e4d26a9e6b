<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.BasicAddPerson" %>
<html>
<head runat="server"><title>BasicAddPerson</title></head>
<body>
<form id="form1" runat="server">
    <asp:RequiredFieldValidator ID="rfvLastName" runat="server" ControlToValidate="txtLastName" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox>
    <asp:RadioButton ID="rbtnMale" runat="server"></asp:RadioButton>
    <asp:RadioButton ID="rbtnFemale" runat="server"></asp:RadioButton>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:RadioButtonList ID="rbtnListAgeBracket" runat="server"></asp:RadioButtonList>
    <asp:TextBox ID="txtPMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPTel2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revPEmail" runat="server" ControlToValidate="txtPEmail" Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="ValidationSummary1" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server"></asp:Button>
</form>
</body>
</html>

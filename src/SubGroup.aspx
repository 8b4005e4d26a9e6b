<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SubGroup" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>SubGroup</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="Label1" runat="server"></asp:Label>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="ValidationSummary1" runat="server"></asp:ValidationSummary>
    <asp:TextBox ID="txtName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtDesc" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtDesc" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlGroupType" runat="server"></ic:iDropDownList>
    <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ddlGroupType" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:GridView ID="dgRoles" runat="server"></asp:GridView>
    <ic:SingleClickButton ID="btnSave" runat="server"></ic:SingleClickButton>
    <asp:Button ID="btnCancel" runat="server"></asp:Button>
</form>
</body>
</html>

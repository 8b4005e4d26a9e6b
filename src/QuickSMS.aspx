<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.QuickSMS" %>
<html>
<head runat="server"><title>QuickSMS</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:RequiredFieldValidator ID="rfvMobile" runat="server" ControlToValidate="txtMobile" Display="Dynamic" ErrorMessage="Mobile number is required."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:LinkButton ID="lbnUpdate" runat="server" Visible="false" Text="Save mobile"></asp:LinkButton>
    <asp:RequiredFieldValidator ID="rfvMsg" runat="server" ControlToValidate="txtMsg" Display="Dynamic" ErrorMessage="Message is required."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine"></asp:TextBox>
    <asp:Button ID="btnSend" runat="server" Text="Send"></asp:Button>
</form>
</body>
</html>

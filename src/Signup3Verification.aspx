<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Signup3Verification" %>
<html>
<head runat="server"><title>Signup3Verification</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblMessage" runat="server"></asp:Label>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ProjectContactView" %>
<html>
<head runat="server"><title>ProjectContactView</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="litPreview" runat="server"></asp:Literal>
</form>
</body>
</html>

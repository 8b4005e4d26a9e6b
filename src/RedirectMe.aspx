<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.RedirectMe" %>
<html>
<head runat="server"><title>RedirectMe</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.download" %>
<html>
<head runat="server"><title>download</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Test1" %>
<html>
<head runat="server"><title>Test1</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>

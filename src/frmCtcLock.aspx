<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CtcLock" %>
<html>
<head runat="server"><title>CtcLock</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>

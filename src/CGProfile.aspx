<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CGProfile" %>
<html>
<head runat="server"><title>Profile</title></head>
<body><form id="form1" runat="server"></form></body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.FBSearch" %>
<html>
<head runat="server"><title>FBSearch</title></head>
<body>
<form id="form1" runat="server">
    <div id="ifrSearch" runat="server"></div>
    <div id="ifrResult" runat="server"></div>
    <input type="hidden" id="hBp" runat="server" />
</form>
</body>
</html>

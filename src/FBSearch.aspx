<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.FBSearch" %>
<html>
<head runat="server"><title>FBSearch</title></head>
<body>
<form id="form1" runat="server">
    <iframe id="ifrSearch" name="ifrSearch" runat="server"></iframe>
    <iframe id="ifrResult" name="ifrResult" runat="server"></iframe>
    <input type="hidden" id="hBp" runat="server" />
</form>
</body>
</html>

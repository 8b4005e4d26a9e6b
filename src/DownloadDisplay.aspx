<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.DownloadDisplay" %>
<html>
<head runat="server"><title>DownloadDisplay</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.DownloadMaster" %>
<html>
<head runat="server"><title>DownloadMaster</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>

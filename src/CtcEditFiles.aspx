<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CtcEditFiles" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>CtcEditFiles</title></head>
<body>
<form id="Form1" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <iframe id="ifrmViewFolders" runat="server" width="100%" height="500" frameborder="0"></iframe>
</form>
</body>
</html>

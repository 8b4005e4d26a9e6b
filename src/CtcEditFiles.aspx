<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CtcEditFiles" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>CtcEditFiles</title></head>
<body>
<form id="Form1" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <div id="ifrmViewFolders" runat="server"></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupTabs" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>GroupTabs</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblName" runat="server"></asp:Label>
    <div id="pnBody" runat="server"><ic:iMLTabs ID="pnTabs" runat="server" Target="ifrViewer"></ic:iMLTabs></div>
    <iframe id="ifrViewer" name="ifrViewer" runat="server" width="100%" height="600" frameborder="0"></iframe>
    <input type="hidden" id="hdICName" runat="server" value="Leader" />
    <asp:Label ID="lblDescription" runat="server"></asp:Label>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupTabs" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>GroupTabs</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblName" runat="server"></asp:Label>
    <ic:iMLTabs ID="pnTabs" runat="server"></ic:iMLTabs>
    <div id="pnBody" runat="server"></div>
    <div id="ifrViewer" runat="server"></div>
    <input type="hidden" id="hdICName" runat="server" />
    <asp:Label ID="lblDescription" runat="server"></asp:Label>
</form>
</body>
</html>

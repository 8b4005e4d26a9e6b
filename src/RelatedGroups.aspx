<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.RelatedGroups" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>RelatedGroups</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="Label1" runat="server"></asp:Label>
    <asp:GridView ID="dgParentGroup" runat="server"></asp:GridView>
    <asp:Label ID="Label2" runat="server"></asp:Label>
    <asp:GridView ID="dgChildGroup" runat="server"></asp:GridView>
    <igs:RedirectLinkButton ID="rlbtnNewGroup" runat="server"></igs:RedirectLinkButton>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.MobileParticularsSummary" %>
<html>
<head runat="server"><title>MobileParticularsSummary</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="litScript" runat="server"></asp:Literal>
    <asp:Literal ID="litDisplayName" runat="server"></asp:Literal>
    <asp:Literal ID="litResult" runat="server"></asp:Literal>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarWPrint" %>
<html>
<head runat="server"><title>CalendarWPrint</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Literal ID="litMonDate" runat="server"></asp:Literal>
    <asp:Literal ID="litThursDate" runat="server"></asp:Literal>
    <asp:Literal ID="litMonSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litThursSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litTuesDate" runat="server"></asp:Literal>
    <asp:Literal ID="litFriDate" runat="server"></asp:Literal>
    <asp:Literal ID="litTuesSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litFriSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litWedDate" runat="server"></asp:Literal>
    <asp:Literal ID="litSatDate" runat="server"></asp:Literal>
    <asp:Literal ID="litWedSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litSatSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litSunDate" runat="server"></asp:Literal>
    <asp:Literal ID="litSunSchd" runat="server"></asp:Literal>
</form>
</body>
</html>

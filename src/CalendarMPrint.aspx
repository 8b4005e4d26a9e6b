<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarMPrint" %>
<html>
<head runat="server"><title>CalendarMPrint</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Repeater ID="rptMonthView" runat="server"></asp:Repeater>
</form>
</body>
</html>

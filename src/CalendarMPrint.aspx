<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarMPrint" %>
<html>
<head runat="server"><title>CalendarMPrint</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Repeater ID="rptMonthView" runat="server"><HeaderTemplate><table class="MonthView"><tr></HeaderTemplate>
        <ItemTemplate><td class="CurMonth<%# Eval("CurMonth") %>" title="<%# Eval("DateRef") %>"><b><%# Eval("DateDisp") %></b><br /><%# Eval("Events") %></td><%# Container.ItemIndex % 7 == 6 ? "</tr><tr>" : "" %></ItemTemplate>
        <FooterTemplate></tr></table></FooterTemplate></asp:Repeater>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarCommonM" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CalendarCommonM</title></head>
<body>
<form id="Form1" runat="server">
    <asp:DropDownList ID="ddlTaskFilter2" runat="server"></asp:DropDownList>
    <ic:ScrollMem ID="ScrollMem1" runat="server"></ic:ScrollMem>
    <asp:Literal ID="litScope" runat="server"></asp:Literal>
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Label ID="lblErrMsgs" runat="server"></asp:Label>
    <igs:RedirectLinkButton ID="rblAddEvent" runat="server" Text="L Add Event"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbPrint" runat="server" Text="Rlb Print"></igs:RedirectLinkButton>
    <dv:draraVelPickerACTB ID="ictcPersonPicker" runat="server"></dv:draraVelPickerACTB>
    <input type="hidden" id="hRID" runat="server" />
    <asp:LinkButton ID="lbnRevertToMyself" runat="server" Text="Revert To Myself"></asp:LinkButton>
    <table><tr><td id="TD1" runat="server"></td></tr></table>
    <asp:Repeater ID="rptMonthView" runat="server"><HeaderTemplate><table class="MonthView"><tr></HeaderTemplate>
        <ItemTemplate><td class="CurMonth<%# Eval("CurMonth") %>" title="<%# Eval("DateRef") %>"><b><%# Eval("DateDisp") %></b><br /><%# Eval("Events") %></td><%# Container.ItemIndex % 7 == 6 ? "</tr><tr>" : "" %></ItemTemplate>
        <FooterTemplate></tr></table></FooterTemplate></asp:Repeater>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarM" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CalendarM</title></head>
<body>
<form id="Form1" runat="server">
    <ic:ScrollMem ID="ScrollMem1" runat="server"></ic:ScrollMem>
    <asp:Literal ID="litScope" runat="server"></asp:Literal>
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Label ID="lblErrMsgs" runat="server"></asp:Label>
    <asp:Literal ID="litAddEvent" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbPrint" runat="server" Text="Rlb Print"></igs:RedirectLinkButton>
    <dv:draraVelPickerACTB ID="ictcPersonPicker" runat="server"></dv:draraVelPickerACTB>
    <input type="hidden" id="hRID" runat="server" />
    <asp:LinkButton ID="lbnRevertToMyself" runat="server" Text="Revert To Myself"></asp:LinkButton>
    <table><tr><td id="TD1" runat="server"></td></tr></table>
    <asp:Repeater ID="rptMonthView" runat="server"><HeaderTemplate><table class="MonthView"><tr></HeaderTemplate>
        <ItemTemplate><td class="CurMonth<%# Eval("CurMonth") %>" title="<%# Eval("DateRef") %>"><b><%# Eval("DateDisp") %></b><br /><%# Eval("Events") %></td><%# Container.ItemIndex % 7 == 6 ? "</tr><tr>" : "" %></ItemTemplate>
        <FooterTemplate></tr></table></FooterTemplate></asp:Repeater>
    <table><tr><td id="TDTaskBar" runat="server"></td></tr></table>
    <asp:DropDownList ID="ddlTaskFilter" runat="server" AutoPostBack="true">
        <asp:ListItem Value="P">Pending</asp:ListItem>
        <asp:ListItem Value="C">Completed</asp:ListItem>
        <asp:ListItem Value="-X">All except cancelled</asp:ListItem>
    </asp:DropDownList>
    <asp:Literal ID="litAddTask" runat="server"></asp:Literal>
    <asp:DataGrid ID="dgTasks" runat="server" AutoGenerateColumns="false" ShowFooter="true"><Columns>
        <asp:BoundColumn HeaderText="Task" />
        <asp:BoundColumn DataField="TargetDate" HeaderText="Begin on" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundColumn DataField="EndDate" HeaderText="Due" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundColumn DataField="OStatus" HeaderText="Status" />
    </Columns></asp:DataGrid>
    <asp:DropDownList ID="ddlTaskFilter2" runat="server"></asp:DropDownList>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarW" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CalendarW</title></head>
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
    <asp:Literal ID="litMonAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litMonDate" runat="server"></asp:Literal>
    <asp:Literal ID="litThursAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litThursDate" runat="server"></asp:Literal>
    <asp:Literal ID="litMonSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litThursSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litTuesAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litTuesDate" runat="server"></asp:Literal>
    <asp:Literal ID="litFriAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litFriDate" runat="server"></asp:Literal>
    <asp:Literal ID="litTuesSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litFriSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litWedAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litWedDate" runat="server"></asp:Literal>
    <asp:Literal ID="litSatAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litSatDate" runat="server"></asp:Literal>
    <asp:Literal ID="litWedSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litSatSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litSunAdd" runat="server"></asp:Literal>
    <asp:Literal ID="litSunDate" runat="server"></asp:Literal>
    <asp:Literal ID="litSunSchd" runat="server"></asp:Literal>
    <asp:DropDownList ID="ddlTaskFilter" runat="server">
        <asp:ListItem Value="P">Pending</asp:ListItem>
        <asp:ListItem Value="C">Completed</asp:ListItem>
        <asp:ListItem Value="-X">All except cancelled</asp:ListItem>
    </asp:DropDownList>
    <ic:iDropDownList ID="ddlFilterBy" runat="server" DataTextField="Category" DataValueField="CategoryID" SQLString="SELECT CategoryID, Category FROM tblCtcCategories WHERE Scope = 'T' ORDER BY SortOrder"></ic:iDropDownList>
    <asp:DropDownList ID="ddlSortby" runat="server">
        <asp:ListItem Value="tblCtcContact.EndDate">Due date</asp:ListItem>
        <asp:ListItem Value="tblCtcContact.TargetDate">Begin-on date</asp:ListItem>
    </asp:DropDownList>
    <asp:DropDownList ID="ddlSortDir" runat="server">
        <asp:ListItem Value=" ASC">Ascending</asp:ListItem>
        <asp:ListItem Value=" DESC">Descending</asp:ListItem>
    </asp:DropDownList>
    <asp:LinkButton ID="lbnTaskFilter" runat="server" Text="Filter"></asp:LinkButton>
    <asp:Literal ID="litAddTask" runat="server"></asp:Literal>
    <asp:DataGrid ID="dgTasks" runat="server" AutoGenerateColumns="false" ShowFooter="true"><Columns>
        <asp:BoundColumn HeaderText="Task" />
        <asp:BoundColumn DataField="TargetDate" HeaderText="Begin on" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundColumn DataField="EndDate" HeaderText="Due" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundColumn DataField="OStatus" HeaderText="Status" />
    </Columns></asp:DataGrid>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TimesheetReportRMS" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>TimesheetReportRMS</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <ic:iDropDownList ID="iddlFilterBy" runat="server"></ic:iDropDownList>
    <telerik:RadDatePicker ID="dtStartDate" runat="server"></telerik:RadDatePicker>
    <telerik:RadDatePicker ID="dtEndDate" runat="server"></telerik:RadDatePicker>
    <asp:DropDownList ID="ddlQuickPeriodSelect" runat="server" AutoPostBack="true"><asp:ListItem Value="">(period)</asp:ListItem><asp:ListItem Value="M">This month</asp:ListItem><asp:ListItem Value="LM">Last month</asp:ListItem><asp:ListItem Value="Q">This quarter</asp:ListItem><asp:ListItem Value="LQ">Last quarter</asp:ListItem><asp:ListItem Value="Y">This year</asp:ListItem><asp:ListItem Value="LY">Last year</asp:ListItem></asp:DropDownList>
    <dv:draraVelPickerACTB ID="txtNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <dv:draraVelPickerACTB ID="txtPNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <pj:iProjectPickerACTB ID="txtProjectPicker" runat="server"></pj:iProjectPickerACTB>
    <asp:Button ID="btnShow" runat="server" Text="Show"></asp:Button>
    <asp:LinkButton ID="lbnExportToExcel" runat="server" Text="Export To Excel"></asp:LinkButton>
    <asp:Label ID="lblSummary" runat="server"></asp:Label>
    <asp:DataGrid ID="dgEntries" runat="server"></asp:DataGrid>
    <asp:Literal ID="litQuickPeriodSelectArry" runat="server"></asp:Literal>
</form>
</body>
</html>

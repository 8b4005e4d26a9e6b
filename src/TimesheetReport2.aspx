<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TimesheetReport2" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>TimesheetReport2</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <ic:iDropDownList ID="iddlFilterBy" runat="server"></ic:iDropDownList>
    <telerik:RadDatePicker ID="dtStartDate" runat="server"></telerik:RadDatePicker>
    <telerik:RadDatePicker ID="dtEndDate" runat="server"></telerik:RadDatePicker>
    <asp:DropDownList ID="ddlQuickPeriodSelect" runat="server"></asp:DropDownList>
    <dv:draraVelPickerACTB ID="txtNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <asp:CheckBox ID="chkIncludeSameOrg" runat="server"></asp:CheckBox>
    <dv:draraVelPickerACTB ID="txtPNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <asp:CheckBox ID="chkPIncludeSameOrg" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkPIncludeSamePer" runat="server"></asp:CheckBox>
    <pj:iProjectPickerACTB ID="txtProjectPicker" runat="server"></pj:iProjectPickerACTB>
    <asp:Button ID="btnShow" runat="server"></asp:Button>
    <asp:LinkButton ID="lbnExportToExcel" runat="server"></asp:LinkButton>
    <asp:DataGrid ID="dgEntries" runat="server"></asp:DataGrid>
    <asp:Literal ID="litQuickPeriodSelectArry" runat="server"></asp:Literal>
</form>
</body>
</html>

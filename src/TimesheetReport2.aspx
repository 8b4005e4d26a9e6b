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
    <asp:DropDownList ID="ddlQuickPeriodSelect" runat="server" AutoPostBack="true"><asp:ListItem Value="">(period)</asp:ListItem><asp:ListItem Value="M">This month</asp:ListItem><asp:ListItem Value="LM">Last month</asp:ListItem><asp:ListItem Value="Q">This quarter</asp:ListItem><asp:ListItem Value="LQ">Last quarter</asp:ListItem><asp:ListItem Value="Y">This year</asp:ListItem><asp:ListItem Value="LY">Last year</asp:ListItem></asp:DropDownList>
    <dv:draraVelPickerACTB ID="txtNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <asp:CheckBox ID="chkIncludeSameOrg" runat="server"></asp:CheckBox>
    <dv:draraVelPickerACTB ID="txtPNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <asp:CheckBox ID="chkPIncludeSameOrg" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkPIncludeSamePer" runat="server"></asp:CheckBox>
    <pj:iProjectPickerACTB ID="txtProjectPicker" runat="server"></pj:iProjectPickerACTB>
    <asp:Button ID="btnShow" runat="server" Text="Show"></asp:Button>
    <asp:LinkButton ID="lbnExportToExcel" runat="server" Text="Export To Excel"></asp:LinkButton>
    <asp:DataGrid ID="dgEntries" runat="server" AutoGenerateColumns="false" ShowFooter="true">
        <Columns>
            <asp:BoundColumn DataField="Org1" HeaderText="Client Organisation"></asp:BoundColumn>
            <asp:BoundColumn DataField="Ctc1" HeaderText="Client Contact"></asp:BoundColumn>
            <asp:BoundColumn DataField="Org2" HeaderText="Staff Organisation"></asp:BoundColumn>
            <asp:BoundColumn DataField="Ctc2" HeaderText="Staff Contact"></asp:BoundColumn>
            <asp:BoundColumn DataField="Org3" HeaderText="Other Organisation"></asp:BoundColumn>
            <asp:BoundColumn DataField="Ctc3" HeaderText="Other Contact"></asp:BoundColumn>
            <asp:BoundColumn DataField="Category" HeaderText="Category"></asp:BoundColumn>
            <asp:BoundColumn DataField="ProjectID" HeaderText="Project ID"></asp:BoundColumn>
            <asp:BoundColumn DataField="Title" HeaderText="Project"></asp:BoundColumn>
            <asp:BoundColumn DataField="ProjectStatus" HeaderText="Project Status"></asp:BoundColumn>
            <asp:BoundColumn DataField="Subject" HeaderText="Subject"></asp:BoundColumn>
            <asp:BoundColumn DataField="Details" HeaderText="Details"></asp:BoundColumn>
            <asp:BoundColumn DataField="TargetDate" HeaderText="From" DataFormatString="{0:d MMM yyyy HH:mm}"></asp:BoundColumn>
            <asp:BoundColumn DataField="EndDate" HeaderText="To" DataFormatString="{0:d MMM yyyy HH:mm}"></asp:BoundColumn>
            <asp:BoundColumn DataField="EnteredBy" HeaderText="Entered By"></asp:BoundColumn>
            <asp:TemplateColumn HeaderText="Hrs"></asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Hrs (part thereof)"></asp:TemplateColumn>
            <asp:BoundColumn DataField="OtherDetails" HeaderText="Other Details"></asp:BoundColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Literal ID="litQuickPeriodSelectArry" runat="server"></asp:Literal>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Timesheet_Log" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="ip" Namespace="iProject" Assembly="iProject" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>Timesheet_Log</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <telerik:RadDatePicker ID="dtDate" runat="server" AutoPostBack="true"></telerik:RadDatePicker>
    <asp:Button ID="btnPrev" runat="server" Text="Prev"></asp:Button>
    <asp:Button ID="btnNext" runat="server" Text="Next"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblDay" runat="server"></asp:Label>
    <asp:DataGrid ID="dgTimesheet" runat="server" AutoGenerateColumns="false" DataKeyField="ContactID">
        <Columns>
            <asp:TemplateColumn HeaderText="From / To">
                <ItemTemplate><asp:Label ID="lblTime" runat="server" Text='<%# Eval("TargetDate", "{0:HH:mm}") + " - " + Eval("EndDate", "{0:HH:mm}") %>'></asp:Label></ItemTemplate>
                <EditItemTemplate><telerik:RadTimePicker ID="tmStart" runat="server" SelectedDate='<%# Eval("TargetDate") %>'></telerik:RadTimePicker> <telerik:RadTimePicker ID="tmEnd" runat="server" SelectedDate='<%# Eval("EndDate") %>'></telerik:RadTimePicker></EditItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Entry">
                <ItemTemplate><asp:Label ID="lblSubject" runat="server" Text='<%# Eval("Subject") %>'></asp:Label> <asp:Label ID="lblCategory" runat="server" Text='<%# Eval("Category") %>'></asp:Label> <asp:Label ID="lblProject" runat="server" Text='<%# Eval("ProjectDesc") %>'></asp:Label></ItemTemplate>
                <EditItemTemplate><asp:TextBox ID="txtTitle" runat="server" Text='<%# Eval("Subject") %>'></asp:TextBox> <asp:TextBox ID="txtDetails" runat="server" TextMode="MultiLine" Text='<%# Eval("Message") %>'></asp:TextBox> <ic:iDropDownList ID="ddlCategory" runat="server"></ic:iDropDownList> <ip:iProjectPickerACTB ID="txtProjectPicker" runat="server"></ip:iProjectPickerACTB></EditItemTemplate>
            </asp:TemplateColumn>
            <asp:EditCommandColumn EditText="Edit" UpdateText="Save" CancelText="Cancel"></asp:EditCommandColumn>
            <asp:ButtonColumn CommandName="Delete" Text="Delete"></asp:ButtonColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Literal ID="litFullDay" runat="server"></asp:Literal>
</form>
</body>
</html>

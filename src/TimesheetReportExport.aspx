<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TimesheetReportExport" %>
<html>
<head runat="server"><title>TimesheetReportExport</title></head>
<body>
<form id="form1" runat="server">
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
</form>
</body>
</html>

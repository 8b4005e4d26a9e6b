<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TimesheetReportExport" %>
<html>
<head runat="server"><title>TimesheetReportExport</title></head>
<body>
<form id="form1" runat="server">
    <asp:DataGrid ID="dgEntries" runat="server"></asp:DataGrid>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Timesheet_Log2" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>Timesheet_Log2</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <telerik:RadDatePicker ID="dtDate" runat="server"></telerik:RadDatePicker>
    <asp:Button ID="btnPrev" runat="server"></asp:Button>
    <asp:Button ID="btnNext" runat="server"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblDay" runat="server"></asp:Label>
    <asp:DataGrid ID="dgTimesheet" runat="server"></asp:DataGrid>
    <ic:iDropDownList ID="iddlCompany" runat="server"></ic:iDropDownList>
    <asp:Literal ID="litFullDay" runat="server"></asp:Literal>
</form>
</body>
</html>

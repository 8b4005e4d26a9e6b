<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.NewField" %>
<html>
<head runat="server"><title>NewField</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:ValidationSummary ID="vsField" runat="server"></asp:ValidationSummary>
    <asp:DataGrid ID="dgField" runat="server"></asp:DataGrid>
    <asp:Button ID="btnAddField" runat="server"></asp:Button>
</form>
</body>
</html>

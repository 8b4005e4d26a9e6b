<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.BasicDuplicateCheck" %>
<html>
<head runat="server"><title>BasicDuplicateCheck</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:DataGrid ID="dgDupRec" runat="server"></asp:DataGrid>
    <asp:Button ID="btnSaveAnyway" runat="server"></asp:Button>
    <asp:Button ID="btnCancel" runat="server"></asp:Button>
</form>
</body>
</html>

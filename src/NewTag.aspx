<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.NewTag" %>
<html>
<head runat="server"><title>NewTag</title></head>
<body>
<form id="Form1" runat="server">
    <asp:DataGrid ID="dgTags" runat="server"></asp:DataGrid>
    <asp:Button ID="btnAddTag" runat="server"></asp:Button>
</form>
</body>
</html>

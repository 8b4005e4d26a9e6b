<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CheckClash" %>
<html>
<head runat="server"><title>CheckClash</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="litClashes" runat="server"></asp:Literal>
</form>
</body>
</html>

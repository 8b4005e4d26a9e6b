<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.MapSettings" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>MapSettings</title></head>
<body>
<form id="Form1" runat="server">
    <ic:iDropDownList ID="ddlMaps" runat="server"></ic:iDropDownList>
    <asp:DataGrid ID="dgMapFields" runat="server"></asp:DataGrid>
    <asp:Button ID="btnUpdate" runat="server"></asp:Button>
    <asp:Button ID="btnRevert" runat="server"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

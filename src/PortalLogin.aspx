<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.PortalLogin" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>PortalLogin</title></head>
<body>
<form id="formLogin" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <asp:TextBox ID="txtID" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPwd" runat="server" TextMode="Password"></asp:TextBox>
    <asp:Button ID="btnLogin" runat="server" Text="Login"></asp:Button>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Label ID="Label1" runat="server"></asp:Label>
</form>
</body>
</html>

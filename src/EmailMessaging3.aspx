<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EmailMessaging3" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>EmailMessaging3</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:Label ID="lblEmailDetails" runat="server"></asp:Label>
    <asp:TextBox ID="EmailConfirm" runat="server"></asp:TextBox>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <ic:SingleClickButton ID="btnSendEmail" runat="server" Text="Send Email"></ic:SingleClickButton>
    <asp:Button ID="btnPrev" runat="server" Text="Prev"></asp:Button>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SMSMessaging2" %>
<html>
<head runat="server"><title>SMSMessaging2</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Label ID="Label1" runat="server"></asp:Label>
    <asp:TextBox ID="FromSMS" runat="server"></asp:TextBox>
    <asp:TextBox ID="CommHistLog" runat="server"></asp:TextBox>
    <asp:Label ID="Label4" runat="server"></asp:Label>
    <asp:HyperLink ID="hlTokenList" runat="server"></asp:HyperLink>
    <asp:TextBox ID="MsgBody" runat="server"></asp:TextBox>
    <asp:Button ID="btnPrev" runat="server" Text="Prev"></asp:Button>
    <asp:Button ID="btnTestSend" runat="server" Text="Test Send"></asp:Button>
    <asp:TextBox ID="TestMobile" runat="server"></asp:TextBox>
    <asp:Button ID="btnSendSMS" runat="server" Text="Send SMS"></asp:Button>
</form>
</body>
</html>

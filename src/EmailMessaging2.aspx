<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EmailMessaging2" %>
<html>
<head runat="server"><title>EmailMessaging2</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Label ID="Label1" runat="server"></asp:Label>
    <asp:TextBox ID="FromEmail" runat="server"></asp:TextBox>
    <asp:Label ID="Label2" runat="server"></asp:Label>
    <asp:TextBox ID="FromName" runat="server"></asp:TextBox>
    <asp:Label ID="Label3" runat="server"></asp:Label>
    <asp:TextBox ID="Subject" runat="server"></asp:TextBox>
    <asp:TextBox ID="CommHistLog" runat="server"></asp:TextBox>
    <asp:Label ID="Label4" runat="server"></asp:Label>
    <asp:HyperLink ID="hlTokenList" runat="server"></asp:HyperLink>
    <asp:TextBox ID="MsgBody" runat="server"></asp:TextBox>
    <asp:Button ID="btnPrev" runat="server" Text="Prev"></asp:Button>
    <asp:Button ID="btnTestSend" runat="server" Text="Test Send"></asp:Button>
    <asp:TextBox ID="TestEmail" runat="server"></asp:TextBox>
    <asp:Button ID="btnSendEmail" runat="server" Text="Send Email"></asp:Button>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SMSMessaging3" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>SMSMessaging3</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:Label ID="lblSMSDetails" runat="server"></asp:Label>
    <asp:TextBox ID="SMSConfirm" runat="server"></asp:TextBox>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <ic:SingleClickButton ID="btnSendSMS" runat="server" Text="Send SMS"></ic:SingleClickButton>
    <asp:Button ID="btnPrev" runat="server" Text="Prev"></asp:Button>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SignupVerificationNotice" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>SignupVerificationNotice</title></head>
<body>
<form id="form1" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <asp:Image ID="Image1" runat="server"></asp:Image>
    <asp:Image ID="Image2" runat="server"></asp:Image>
    <asp:LinkButton ID="btnResend" runat="server" Text="Resend"></asp:LinkButton>
    <asp:Label ID="lblResend" runat="server"></asp:Label>
    <asp:Label ID="Label1" runat="server"></asp:Label>
</form>
</body>
</html>

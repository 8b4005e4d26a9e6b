<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CommsHome" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CommsHome</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="rlbnNewEmail" runat="server"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewSMS" runat="server"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewPost" runat="server"></igs:RedirectLinkButton>
    <div id="divMain" runat="server"></div>
    <asp:Repeater ID="rptCompleted" runat="server"></asp:Repeater>
    <asp:Repeater ID="rptOutstanding" runat="server"></asp:Repeater>
    <asp:Repeater ID="rptUpcoming" runat="server"></asp:Repeater>
    <asp:LinkButton ID="lbnMainNew" runat="server"></asp:LinkButton>
    <asp:Literal ID="litPendOthersApprvl" runat="server"></asp:Literal>
    <asp:Literal ID="litPendYourApprvl" runat="server"></asp:Literal>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CommsHome" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CommsHome</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="rlbnNewEmail" runat="server" Text="New Email" URL="EmailMessaging.aspx"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewSMS" runat="server" Text="New SMS" URL="SMSMessaging.aspx"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewPost" runat="server" Text="New Post" URL="LabelsPrinting.aspx"></igs:RedirectLinkButton>
    <div id="divMain" runat="server"></div>
    <asp:Repeater ID="rptCompleted" runat="server"><ItemTemplate><div><%# Eval("Medium") %> <%# Eval("Subject") %> (<%# Eval("Dated") %>, <%# Eval("DisplayName") %>)</div></ItemTemplate></asp:Repeater>
    <asp:Repeater ID="rptOutstanding" runat="server"><ItemTemplate><div><%# Eval("Medium") %> <%# Eval("Subject") %> (<%# Eval("Dated") %>, <%# Eval("DisplayName") %>)</div></ItemTemplate></asp:Repeater>
    <asp:Repeater ID="rptUpcoming" runat="server"><ItemTemplate><div><%# Eval("Medium") %> <%# Eval("Subject") %> (<%# Eval("Dated") %>, <%# Eval("DisplayName") %>)</div></ItemTemplate></asp:Repeater>
    <asp:LinkButton ID="lbnMainNew" runat="server" Text="Main New"></asp:LinkButton>
    <asp:Literal ID="litPendOthersApprvl" runat="server"></asp:Literal>
    <asp:Literal ID="litPendYourApprvl" runat="server"></asp:Literal>
</form>
</body>
</html>

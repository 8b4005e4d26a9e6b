<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ContactHome" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>ContactHome</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="rlbnNewContact" runat="server"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewOrganisation" runat="server"></igs:RedirectLinkButton>
    <div id="ifrContent" runat="server"></div>
</form>
</body>
</html>

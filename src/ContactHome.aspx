<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ContactHome" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>ContactHome</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="rlbnNewContact" runat="server" Text="New Contact" URL="AddNewPerson.aspx" IsPopup="true"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewOrganisation" runat="server" Text="New Organisation" URL="AddNewOrg.aspx" IsPopup="true"></igs:RedirectLinkButton>
    <iframe id="ifrContent" runat="server" name="ifrContent"></iframe>
</form>
</body>
</html>

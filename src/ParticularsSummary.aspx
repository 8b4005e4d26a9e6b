<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ParticularsSummary" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>ParticularsSummary</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hRefresh" runat="server" value="0" />
    <asp:Panel ID="pnInfoSummary" runat="server"></asp:Panel>
    <input type="hidden" id="hCtrlCount" runat="server" />
    <igs:RedirectButton ID="rbnEditContact" runat="server" Text="Edit Contact"></igs:RedirectButton>
    <igs:RedirectButton ID="rbnContactInfo" runat="server" Text="Contact Info"></igs:RedirectButton>
</form>
</body>
</html>

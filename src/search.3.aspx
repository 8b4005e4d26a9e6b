<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SearchContact" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>SearchContact</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="rlbnNewContact" runat="server" Text="New Contact" URL="AddNewPerson.aspx" IsPopup="true"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbnNewOrganisation" runat="server" Text="New Organisation" URL="AddNewOrg.aspx" IsPopup="true"></igs:RedirectLinkButton>
    <asp:Label ID="lblPageTitle" runat="server"></asp:Label>
    <asp:Label ID="lblPageTitleCaption" runat="server"></asp:Label>
    <asp:Panel ID="pnSearch" runat="server"></asp:Panel>
    <asp:Panel ID="pnDynamicSearch" runat="server"></asp:Panel>
    <asp:Button ID="btnSearch" runat="server" Text="Search"></asp:Button>
    <asp:RadioButtonList ID="rblSearchOptions" runat="server"></asp:RadioButtonList>
    <ic:SingleClickConfirmationButton ID="btnClearSL" runat="server" Text="Clear SL"></ic:SingleClickConfirmationButton>
    <asp:Button ID="btnViewSL" runat="server" Text="View SL"></asp:Button>
    <igs:RedirectButton ID="btnMsgSL" runat="server" Text="Msg SL" URL="EventScheduler.aspx?MS=Email"></igs:RedirectButton>
    <igs:RedirectButton ID="btnSMSSL" runat="server" Text="SMSSL" URL="EventScheduler.aspx?MS=SMS"></igs:RedirectButton>
    <asp:Button ID="btnSaveSL" runat="server" Text="Save SL"></asp:Button>
    <asp:Button ID="btnRemoveSL" runat="server" Text="Remove SL"></asp:Button>
    <asp:Button ID="btnIntersectSL" runat="server" Text="Intersect SL"></asp:Button>
    <input type="hidden" id="hCSID" runat="server" />
    <asp:CheckBox ID="cbxAHide" runat="server"></asp:CheckBox>
    <asp:Button ID="btnViewTog" runat="server" Text="View Tog"></asp:Button>
</form>
</body>
</html>

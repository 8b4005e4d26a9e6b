<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EventListing" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>EventListing</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hRefresh" runat="server" />
    <igs:RedirectLinkButton ID="btnCreateEmail" runat="server"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="btnCreateSMS" runat="server"></igs:RedirectLinkButton>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:LinkButton ID="lbnFilter" runat="server"></asp:LinkButton>
    <asp:Label ID="lblFilterString" runat="server"></asp:Label>
    <asp:Panel ID="pnlFilter" runat="server"></asp:Panel>
    <pdp:DateTextBox ID="txtFromDate" runat="server"></pdp:DateTextBox>
    <pdp:DateTextBox ID="txtToDate" runat="server"></pdp:DateTextBox>
    <ic:iDropDownList ID="ddlMedium" runat="server"></ic:iDropDownList>
    <asp:Button ID="btnRefresh" runat="server"></asp:Button>
    <ic:iDropDownList ID="ddlSpecialDates" runat="server"></ic:iDropDownList>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server"></asp:LinkButton>
    <asp:Panel ID="pnEventsStatus" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgEventsStatus" runat="server"></asp:DataGrid>
</form>
</body>
</html>

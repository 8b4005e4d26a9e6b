<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ExportContacts" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>ExportContacts</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="lbnMaps" runat="server"></igs:RedirectLinkButton>
    <ic:iDropDownList ID="ddlMaps" runat="server"></ic:iDropDownList>
    <ic:iDropDownList ID="ddlTagNames" runat="server"></ic:iDropDownList>
    <asp:DropDownList ID="ddlExportType" runat="server"></asp:DropDownList>
    <asp:Button ID="btnExport" runat="server"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <ic:iDropDownList ID="IDropDownList1" runat="server"></ic:iDropDownList>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ExportContacts" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>ExportContacts</title></head>
<body>
<form id="Form1" runat="server">
    Map <ic:iDropDownList ID="ddlMaps" runat="server" SQLString="SELECT MapID, MapName FROM tblCtcIEMaps WHERE Type IN ('B','E') ORDER BY MapName"></ic:iDropDownList>
    <igs:RedirectLinkButton ID="lbnMaps" runat="server" Text="Maps" URL="IEMaps.aspx?T=E" IsPopup="true"></igs:RedirectLinkButton>
    Contacts <ic:iDropDownList ID="ddlTagNames" runat="server"></ic:iDropDownList>
    Format <asp:DropDownList ID="ddlExportType" runat="server"></asp:DropDownList>
    <asp:Button ID="btnExport" runat="server" Text="Export"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <ic:iDropDownList ID="IDropDownList1" runat="server" Visible="false"></ic:iDropDownList>
</form>
</body>
</html>

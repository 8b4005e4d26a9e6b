<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ImportContacts" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="mc" Namespace="Mediachase.FileUploader.Web.UI" Assembly="Mediachase.FileUploader" %>
<html>
<head runat="server"><title>ImportContacts</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Panel ID="pnUpload" runat="server"></asp:Panel>
    <mc:McHtmlInputFile ID="CSVChooser" runat="server"></mc:McHtmlInputFile>
    <asp:Button ID="btnImport" runat="server"></asp:Button>
    <asp:Panel ID="pnImports" runat="server"></asp:Panel>
    <asp:DropDownList ID="ddlMaxRows" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlSheetName" runat="server"></asp:DropDownList>
    <asp:DataGrid ID="dgImports" runat="server"></asp:DataGrid>
    <ic:iDropDownList ID="ddlMaps" runat="server"></ic:iDropDownList>
    <igs:RedirectLinkButton ID="lbnMaps" runat="server"></igs:RedirectLinkButton>
    <ic:iDropDownList ID="ddlTemplateID" runat="server"></ic:iDropDownList>
    <ic:SingleClickConfirmationButton ID="btnImportNow" runat="server"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnClearImport" runat="server"></ic:SingleClickConfirmationButton>
    <input type="hidden" id="hRefresh" runat="server" />
</form>
</body>
</html>

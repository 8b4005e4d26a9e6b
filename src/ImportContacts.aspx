<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ImportContacts" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="mc" Namespace="Mediachase.FileUploader.Web.UI" Assembly="Mediachase.FileUploader" %>
<html>
<head runat="server"><title>ImportContacts</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Panel ID="pnUpload" runat="server">
        <mc:McHtmlInputFile ID="CSVChooser" runat="server"></mc:McHtmlInputFile>
        <asp:Button ID="btnImport" runat="server" Text="Upload"></asp:Button>
    </asp:Panel>
    <asp:Panel ID="pnImports" runat="server" Visible="false">
        Sheet <asp:DropDownList ID="ddlSheetName" runat="server" AutoPostBack="true" DataTextField="TABLE_NAME"></asp:DropDownList>
        Rows <asp:DropDownList ID="ddlMaxRows" runat="server" AutoPostBack="true">
            <asp:ListItem Value="10">10</asp:ListItem><asp:ListItem Value="50">50</asp:ListItem>
            <asp:ListItem Value="100">100</asp:ListItem><asp:ListItem Value="100 PERCENT">All</asp:ListItem>
        </asp:DropDownList>
        <asp:DataGrid ID="dgImports" runat="server"></asp:DataGrid>
        Map <ic:iDropDownList ID="ddlMaps" runat="server" DataTextField="MapName" DataValueField="MapID" SQLString="SELECT MapID, MapName FROM tblCtcIEMaps WHERE Type IN ('B','I') ORDER BY MapName"></ic:iDropDownList>
        <igs:RedirectLinkButton ID="lbnMaps" runat="server" Text="Maps" URL="IEMaps.aspx?T=I&DID=ddlMaps" IsPopup="true"></igs:RedirectLinkButton>
        Template <ic:iDropDownList ID="ddlTemplateID" runat="server" SQLString="SELECT DISTINCT TemplateID FROM tblCtcTemplateSecurity WHERE Type = N'Person' ORDER BY TemplateID"></ic:iDropDownList>
        <ic:SingleClickConfirmationButton ID="btnImportNow" runat="server" Text="Import Now"></ic:SingleClickConfirmationButton>
        <ic:SingleClickConfirmationButton ID="btnClearImport" runat="server" Text="Clear" ConfirmationMessage="Discard the uploaded file?"></ic:SingleClickConfirmationButton>
    </asp:Panel>
    <input type="hidden" id="hRefresh" runat="server" />
</form>
</body>
</html>

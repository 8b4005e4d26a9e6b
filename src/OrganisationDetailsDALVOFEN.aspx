<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.OrganisationDetailsDALVOFEN" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<html>
<head runat="server"><title>OrganisationDetailsDALVOFEN</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hNameChange" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" />
    <input type="hidden" id="hHaveChanged" runat="server" />
    <input type="hidden" id="hScript" runat="server" />
    <input type="hidden" id="hChangeLog" runat="server" />
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <kb:QuickAttachFile ID="qafImgPhoto" runat="server" SaveAsName="Photo"></kb:QuickAttachFile>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDisplayName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtID" runat="server"></asp:TextBox>
    <asp:Label ID="LblEntityKeyType" runat="server"></asp:Label>
    <input type="reset" id="btnRevert" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <asp:Panel ID="pnParticulars" runat="server"></asp:Panel>
</form>
</body>
</html>

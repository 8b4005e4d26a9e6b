<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupTree" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="radt" Namespace="Telerik.WebControls" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>GroupTree</title></head>
<body>
<form id="form1" runat="server">
    <asp:Literal ID="litCSS" runat="server"></asp:Literal>
    <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
    <asp:Button ID="btnSearch" runat="server"></asp:Button>
    <ic:iCheckBoxList ID="cblFields" runat="server"></ic:iCheckBoxList>
    <radt:RadTreeView ID="rtvGroups" runat="server"></radt:RadTreeView>
    <asp:LinkButton ID="lbnRefresh" runat="server"></asp:LinkButton>
    <div id="divControl" runat="server"></div>
    <ic:ConfirmationLinkButton ID="lbnRebuild" runat="server"></ic:ConfirmationLinkButton>
    <ic:ConfirmationLinkButton ID="lbnDelete" runat="server"></ic:ConfirmationLinkButton>
    <ic:ConfirmationLinkButton ID="lbnDelink" runat="server"></ic:ConfirmationLinkButton>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <input type="hidden" id="hExpandedNodes" runat="server" />
    <input type="hidden" id="hLastSelectedNode" runat="server" />
</form>
</body>
</html>

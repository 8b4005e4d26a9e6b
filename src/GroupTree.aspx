<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupTree" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="radt" Namespace="Telerik.WebControls" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>GroupTree</title>
<script type="text/javascript">
function iFrNav(url) { var f = document.getElementById('ifrMain'); if (f) f.src = url; else document.addEventListener('DOMContentLoaded', function () { iFrNav(url); }); }
function saveTreeState() {
    var t = window['rtvGroups'], exp = '|', items = document.getElementById('rtvGroups').getElementsByTagName('li');
    for (var i = 0; i < items.length; i++) { var n = t.Node(items[i].getAttribute('data-path')); if (n.Expanded) exp += n.Value + '|'; }
    document.getElementById('hExpandedNodes').value = exp;
    new Image().src = 'GroupTree.aspx?EPN=' + encodeURIComponent(exp) + '&LSN=' + encodeURIComponent(document.getElementById('hLastSelectedNode').value);
}
function nodeClicked(node) {
    document.getElementById('hLastSelectedNode').value = node.Value;
    iFrNav('GroupTabs.aspx?GroupID=' + node.Value);
    saveTreeState();
}
</script>
</head>
<body>
<form id="form1" runat="server">
    <asp:Literal ID="litCSS" runat="server"></asp:Literal>
    <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
    <asp:Button ID="btnSearch" runat="server" Text="Search"></asp:Button>
    <ic:iCheckBoxList ID="cblFields" runat="server" RepeatDirection="Horizontal"></ic:iCheckBoxList>
    <asp:LinkButton ID="lbnRefresh" runat="server" Text="Refresh"></asp:LinkButton>
    <div id="divControl" runat="server">
        <ic:ConfirmationLinkButton ID="lbnRebuild" runat="server" Text="Rebuild permissions" ConfirmationMessage="Rebuild the permissions of all groups?"></ic:ConfirmationLinkButton>
        <ic:ConfirmationLinkButton ID="lbnDelete" runat="server" Text="Delete" ConfirmationMessage="Delete the selected group(s)?"></ic:ConfirmationLinkButton>
        <ic:ConfirmationLinkButton ID="lbnDelink" runat="server" Text="Delink" ConfirmationMessage="Remove the selected group(s) from their parent?"></ic:ConfirmationLinkButton>
    </div>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <radt:RadTreeView ID="rtvGroups" runat="server" AfterClientClick="nodeClicked" AfterClientToggle="saveTreeState"></radt:RadTreeView>
    <input type="hidden" id="hExpandedNodes" runat="server" />
    <input type="hidden" id="hLastSelectedNode" runat="server" />
    <iframe id="ifrMain" name="ifrMain" width="100%" height="600" frameborder="0"></iframe>
</form>
</body>
</html>

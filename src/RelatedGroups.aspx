<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.RelatedGroups" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>RelatedGroups</title>
<script type="text/javascript">function refreshPage() { __doPostBack('__Page', 'MyCustomArgument'); }</script>
</head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="Label1" runat="server" Text="Parent group"></asp:Label>
    <asp:GridView ID="dgParentGroup" runat="server" AutoGenerateColumns="false">
        <Columns>
            <asp:BoundField DataField="GroupName" HeaderText="Name" />
            <asp:BoundField DataField="GroupType" HeaderText="Type" />
            <asp:BoundField DataField="GroupDescription" HeaderText="Description" />
            <asp:TemplateField HeaderText="Leader"><ItemTemplate><asp:Label ID="lblPLeader" runat="server" /></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:Label ID="Label2" runat="server" Text="Sub-groups"></asp:Label>
    <asp:GridView ID="dgChildGroup" runat="server" AutoGenerateColumns="false" EmptyDataText="No sub-groups.">
        <Columns>
            <asp:TemplateField HeaderText="Name"><ItemTemplate><igs:RedirectLinkButton ID="rlbtnGroup" runat="server" IsPopup="true" AutoPostBack="false" CausesValidation="false"  Text="Group"/></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="GroupType" HeaderText="Type" />
            <asp:BoundField DataField="GroupDescription" HeaderText="Description" />
            <asp:TemplateField HeaderText="Leader"><ItemTemplate><asp:Label ID="lblCLeader" runat="server" /></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <igs:RedirectLinkButton ID="rlbtnNewGroup" runat="server" Text="New sub-group" IsPopup="true" AutoPostBack="false" PWidth="700" PHeight="500" CausesValidation="false"></igs:RedirectLinkButton>
</form>
</body>
</html>

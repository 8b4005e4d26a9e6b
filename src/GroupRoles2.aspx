<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupRoles2" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>GroupRoles2</title>
<script type="text/javascript">function refreshPage() { __doPostBack('__Page', 'MyCustomArgument'); }
function RemoveGroupRole(roleID, role) {
    var reason = prompt('Please give the reason for the removal:', '');
    if (reason === null) return false;
    __doPostBack('GroupRoleRemove', roleID + '\u2022' + role + '\u2022' + reason);
    return false;
}</script>
</head>
<body>
<form id="form1" runat="server">
    <asp:Literal ID="lit" runat="server" Visible="false"></asp:Literal>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:LinkButton ID="lnkEveryone" runat="server" Text="Everyone"></asp:LinkButton>
    <asp:LinkButton ID="lnkGetCount" runat="server" Text="Show counts"></asp:LinkButton>
    <asp:DataGrid ID="dgRoleNames" runat="server" AutoGenerateColumns="false" DataKeyField="RoleName" ShowHeader="false">
        <Columns>
            <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkRoleName" runat="server" CommandName="loadRoleName" CausesValidation="false"  Text="Role Name"/></ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="TagName" Visible="false" />
            <asp:TemplateColumn><ItemTemplate><igs:RedirectLinkButton ID="lbnEdit" runat="server" Text="Edit" URL="EditTagName.aspx" IsPopup="true" AutoPostBack="false" PWidth="700" PHeight="500" CausesValidation="false" /></ItemTemplate></asp:TemplateColumn>
            <asp:TemplateColumn><ItemTemplate><ic:ConfirmationLinkButton ID="lbnDelRole" runat="server" Text="Delete" CommandName="Del" ConfirmationMessage="Please confirm action: delete this role" CausesValidation="false" /></ItemTemplate></asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
    <igs:RedirectLinkButton ID="rlbtnAddRoles" runat="server" Text="Add role" IsPopup="true" AutoPostBack="false" PWidth="500" PHeight="300" CausesValidation="false"></igs:RedirectLinkButton>
    <asp:Label ID="lblCurrentRole" runat="server"></asp:Label>
    <asp:Panel ID="pnlAssignRole" runat="server">
        <dv:draraVelPickerACTB ID="txtRoleID" runat="server"></dv:draraVelPickerACTB>
        <asp:DropDownList ID="ddlRoles" runat="server"></asp:DropDownList>
        <asp:Button ID="btnAssign" runat="server" Text="Assign"></asp:Button>
    </asp:Panel>
    <asp:Label ID="lblNoRecords" runat="server"></asp:Label>
    <asp:Panel ID="pnlPaging" runat="server">
        <asp:LinkButton ID="FirstPage" runat="server" Text="First"></asp:LinkButton>
        <asp:LinkButton ID="PrevPage" runat="server" Text="Prev"></asp:LinkButton>
        Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true"></asp:DropDownList> of <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
        <asp:LinkButton ID="NextPage" runat="server" Text="Next"></asp:LinkButton>
        <asp:LinkButton ID="LastPage" runat="server" Text="Last"></asp:LinkButton>
    </asp:Panel>
    <asp:Panel ID="pnlRoles" runat="server">
        <asp:DataGrid ID="dgRoles" runat="server" AutoGenerateColumns="false" DataKeyField="RoleID" PageSize="20">
            <Columns>
                <asp:TemplateColumn HeaderText="Name"><ItemTemplate><igs:RedirectLinkButton ID="rlbtnDisp" runat="server" IsPopup="true" AutoPostBack="false" CausesValidation="false"  Text="Disp"/></ItemTemplate></asp:TemplateColumn>
                <asp:BoundColumn DataField="Tel1" HeaderText="Tel" />
                <asp:BoundColumn DataField="Mobile" HeaderText="Mobile" />
                <asp:BoundColumn DataField="Email1" HeaderText="E-mail" />
                <asp:TemplateColumn HeaderText="Roles"><ItemTemplate><asp:Label ID="lblRoles" runat="server" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lbnSelect" runat="server" Text="Select" CommandName="SelectDisp" CausesValidation="false" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate><ic:ConfirmationLinkButton ID="cmdDel" runat="server" CausesValidation="false"  Text="Del"/></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </asp:Panel>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SearchResult_admin_" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>SearchResult_admin_</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="True"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblIndividualResultCount" runat="server"></asp:Label>
    <asp:Label ID="lblOrganisationResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:DropDownList ID="ddlExport" runat="server" AutoPostBack="True"><asp:ListItem Value=""> - Export To Excel (XLSX) - </asp:ListItem></asp:DropDownList>
    <asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="False" AllowSorting="True" DataKeyField="RoleID">
        <Columns>
            <asp:BoundColumn DataField="DisplayName" HeaderText="Name" SortExpression="DisplayName"></asp:BoundColumn>
            <asp:BoundColumn DataField="Organisation" HeaderText="Organisation" SortExpression="Organisation"></asp:BoundColumn>
            <asp:BoundColumn DataField="Designation" HeaderText="Designation"></asp:BoundColumn>
            <asp:BoundColumn DataField="Email1" HeaderText="Email" SortExpression="Email1"></asp:BoundColumn>
            <asp:BoundColumn DataField="Tel1" HeaderText="Tel"></asp:BoundColumn>
            <asp:BoundColumn DataField="Mobile" HeaderText="Mobile"></asp:BoundColumn>
            <asp:TemplateColumn><ItemTemplate>
            <igs:RedirectLinkButton ID="lbnDispName" runat="server" Text='<%# Eval("DisplayName") %>' URL='<%# "ParticularsSummary.aspx?PID=" + Eval("PersonID") %>'></igs:RedirectLinkButton>
            <igs:RedirectLinkButton ID="lbnEdit" runat="server" Text="Edit" URL='<%# "SingleContact.aspx?PID=" + Eval("PersonID") %>'></igs:RedirectLinkButton>
            <ic:ConfirmationLinkButton ID="lbnDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument='<%# Eval("PersonID") + "," + Eval("RoleID") %>' ConfirmationMessage="Please confirm deleting this contact"></ic:ConfirmationLinkButton>
            <asp:LinkButton ID="lbnMergeSub" runat="server" Text="Merge" CommandName="MergeSub" CommandArgument='<%# Eval("RoleID") %>'></asp:LinkButton>
            <ic:ConfirmationLinkButton ID="lbnMergeMain" runat="server" Text="Keep this" CommandName="MergeMain" CommandArgument='<%# Eval("RoleID") %>' ConfirmationMessage='<%# Eval("DisplayName") + ", " + Eval("Organisation") + " (" + Eval("RoleID") + ")" %>'></ic:ConfirmationLinkButton>
            </ItemTemplate></asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.RecipientList" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>RecipientList</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:DataGrid ID="dgRecipient" runat="server" AutoGenerateColumns="false" AllowSorting="true" DataKeyField="RoleID">
        <Columns>
            <asp:TemplateColumn><ItemTemplate><igs:RedirectLinkButton ID="lbnDispName" runat="server" Text="View" URL='<%# "ParticularsSummary.aspx?PID=" + Eval("PersonID") %>'></igs:RedirectLinkButton></ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="DisplayName" HeaderText="Name" SortExpression="DisplayName"></asp:BoundColumn>
            <asp:BoundColumn DataField="Organisation" HeaderText="Organisation" SortExpression="Organisation"></asp:BoundColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

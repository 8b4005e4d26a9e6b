<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupResult" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>GroupResult</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Panel ID="pnlPaging" runat="server">
        <asp:Label ID="lblResultCount" runat="server"></asp:Label> record(s)
        <asp:LinkButton ID="FirstPage" runat="server" Text="First"></asp:LinkButton>
        <asp:LinkButton ID="PrevPage" runat="server" Text="Prev"></asp:LinkButton>
        Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true"></asp:DropDownList> of <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
        <asp:LinkButton ID="NextPage" runat="server" Text="Next"></asp:LinkButton>
        <asp:LinkButton ID="LastPage" runat="server" Text="Last"></asp:LinkButton>
    </asp:Panel>
    <asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="false" AllowSorting="true" PageSize="20">
        <Columns>
            <asp:BoundColumn DataField="GroupName" HeaderText="Group" SortExpression="GroupName" />
            <asp:BoundColumn DataField="RoleName" HeaderText="Role" SortExpression="RoleName" />
            <asp:BoundColumn DataField="DisplayName" HeaderText="Person" SortExpression="DisplayName" />
            <asp:TemplateColumn><ItemTemplate><igs:RedirectLinkButton ID="lbnPersonEdit" runat="server" Text="Edit" URL='<%# "PersonDetails.aspx?PID=" + Eval("PersonID") %>' PWidth="900" PHeight="600" IsPopup="true" AutoPostBack="false" CausesValidation="false" /></ItemTemplate></asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LSResult" %>
<html>
<head runat="server"><title>LSResult</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="True"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="False" AllowSorting="True" DataKeyField="RoleID">
        <Columns>
            <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="cbxPick" runat="server" AutoPostBack="True"></asp:CheckBox><input type="hidden" id="hLoginID" runat="server" value='<%# Eval("LoginID") %>' /></ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="DisplayName" Visible="False"></asp:BoundColumn>
            <asp:BoundColumn DataField="Organisation" Visible="False"></asp:BoundColumn>
            <asp:BoundColumn DataField="DisplayName" HeaderText="Name" SortExpression="DisplayName"></asp:BoundColumn>
            <asp:BoundColumn DataField="Organisation" HeaderText="Organisation" SortExpression="Organisation"></asp:BoundColumn>
            <asp:BoundColumn DataField="Address" HeaderText="Address"></asp:BoundColumn>
            <asp:BoundColumn DataField="Tel" HeaderText="Tel"></asp:BoundColumn>
            <asp:BoundColumn DataField="Mobile" HeaderText="Mobile"></asp:BoundColumn>
            <asp:BoundColumn DataField="Email" HeaderText="Email"></asp:BoundColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

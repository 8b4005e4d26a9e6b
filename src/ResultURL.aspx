<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ResultURL" MasterPageFile="~/FBResult.Master" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID">
        <Columns>
            <asp:ButtonColumn CommandName="Select" Text="Select"></asp:ButtonColumn>
            <asp:BoundColumn DataField="DisplayName" HeaderText="Name"></asp:BoundColumn>
            <asp:BoundColumn DataField="Email" HeaderText="Email"></asp:BoundColumn>
            <asp:BoundColumn DataField="Mobile" HeaderText="Mobile"></asp:BoundColumn>
            <asp:BoundColumn DataField="Tel1" HeaderText="Tel"></asp:BoundColumn>
        </Columns>
    </asp:DataGrid>
</asp:Content>

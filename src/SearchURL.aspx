<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SearchURL" MasterPageFile="~/FBSearch1.Master" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:TextBox ID="txtName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
</asp:Content>

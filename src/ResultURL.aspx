<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ResultURL" MasterPageFile="~/FBResult.Master" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:DataGrid ID="dgResult" runat="server"></asp:DataGrid>
</asp:Content>

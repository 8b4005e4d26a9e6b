<%@ Control Language="C#" AutoEventWireup="false" Inherits="draraVel.GeneralSearch" %>
    <asp:Label ID="Label1" runat="server"></asp:Label>
    <asp:TextBox ID="TextBox1" runat="server"></asp:TextBox>
    <asp:TextBox ID="TextBox2" runat="server"></asp:TextBox>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TemplateSecurity" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>TemplateSecurity</title></head>
<body>
<form id="Form1" runat="server">
    <asp:DropDownList ID="ddlSecType" runat="server"></asp:DropDownList>
    <ic:iDropDownList ID="ddlSecTemplate" runat="server"></ic:iDropDownList>
    <ic:SingleClickButton ID="btnSaveTemplate" runat="server"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnSaveAsTemplate" runat="server"></ic:SingleClickButton>
    <ic:SingleClickConfirmationButton ID="btnDeleteTemplate" runat="server"></ic:SingleClickConfirmationButton>
    <asp:DataGrid ID="dgPermission" runat="server"></asp:DataGrid>
    <input type="hidden" id="hNewTemplateName" runat="server" />
</form>
</body>
</html>

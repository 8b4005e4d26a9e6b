<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TemplateSecurity" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>TemplateSecurity</title></head>
<body>
<form id="Form1" runat="server">
    <asp:DropDownList ID="ddlSecType" runat="server" AutoPostBack="True"></asp:DropDownList>
    <ic:iDropDownList ID="ddlSecTemplate" runat="server" AutoPostBack="True" DataTextField="TemplateID" DataValueField="TemplateID"></ic:iDropDownList>
    <ic:SingleClickButton ID="btnSaveTemplate" runat="server" Text="Save"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnSaveAsTemplate" runat="server" Text="Save As" OnClientClick="var n = prompt('New template name', ''); if (!n) return false; document.getElementById('hNewTemplateName').value = n;"></ic:SingleClickButton>
    <ic:SingleClickConfirmationButton ID="btnDeleteTemplate" runat="server" Text="Delete"></ic:SingleClickConfirmationButton>
    <asp:DataGrid ID="dgPermission" runat="server" AutoGenerateColumns="False" DataKeyField="Permission"><Columns>
        <asp:BoundColumn DataField="Description"></asp:BoundColumn>
        <asp:TemplateColumn><ItemTemplate><igs:TargetPickerTextBox ID="txtTarget" runat="server" Text='<%# Eval("Target") %>'></igs:TargetPickerTextBox></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
    <input type="hidden" id="hNewTemplateName" runat="server" />
</form>
</body>
</html>

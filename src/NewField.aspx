<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.NewField" %>
<%@ Register TagPrefix="tk" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>NewField</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:ValidationSummary ID="vsField" runat="server"></asp:ValidationSummary>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName"><Columns>
        <asp:BoundColumn DataField="FieldName"></asp:BoundColumn>
        <asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtTxt" runat="server"></asp:TextBox><tk:RadDatePicker ID="txtDte" runat="server"></tk:RadDatePicker><asp:DropDownList ID="ddllv" runat="server"></asp:DropDownList></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldType"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:Button ID="btnAddField" runat="server" Text="Add Field"></asp:Button>
</form>
</body>
</html>

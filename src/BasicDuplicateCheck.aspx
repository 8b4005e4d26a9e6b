<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.BasicDuplicateCheck" %>
<html>
<head runat="server"><title>BasicDuplicateCheck</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:DataGrid ID="dgDupRec" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID"><Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="cbxPick" runat="server" AutoPostBack="True"></asp:CheckBox><input type="hidden" id="hDispName" runat="server" value='<%# Eval("DisplayName") %>' /><input type="hidden" id="hLoginID" runat="server" value='<%# Eval("LoginID") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><asp:Literal ID="litDispName" runat="server"></asp:Literal></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="NRIC"></asp:TemplateColumn>
        <asp:BoundColumn DataField="Organisation"></asp:BoundColumn>
        <asp:BoundColumn DataField="Contact"></asp:BoundColumn>
        <asp:BoundColumn DataField="Email"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:Button ID="btnSaveAnyway" runat="server" Text="Save Anyway"></asp:Button>
    <asp:Button ID="btnCancel" runat="server" Text="Cancel"></asp:Button>
</form>
</body>
</html>

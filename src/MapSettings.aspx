<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.MapSettings" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>MapSettings</title></head>
<body>
<form id="Form1" runat="server">
    <ic:iDropDownList ID="ddlMaps" runat="server" AutoPostBack="true" SQLString="SELECT MapID, MapName FROM tblCtcIEMaps ORDER BY MapName"></ic:iDropDownList>
    <asp:DataGrid ID="dgMapFields" runat="server" AutoGenerateColumns="false" DataKeyField="MapFieldID">
        <Columns>
            <asp:BoundColumn DataField="FieldOrder" HeaderText="#"></asp:BoundColumn>
            <asp:BoundColumn DataField="Alias" HeaderText="Field"></asp:BoundColumn>
            <asp:TemplateColumn HeaderText="Header"><ItemTemplate><asp:TextBox ID="txtHeader" runat="server" Text='<%# Eval("Header") %>'></asp:TextBox></ItemTemplate></asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="Key"><ItemTemplate><asp:CheckBox ID="cbxIsKey" runat="server" Checked='<%# Eval("IsKey") %>'></asp:CheckBox></ItemTemplate></asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
    <asp:Button ID="btnUpdate" runat="server" Text="Update"></asp:Button>
    <asp:Button ID="btnRevert" runat="server" Text="Revert"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EditTagName" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>EditTagNameDetails</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblLabel" runat="server"></asp:Label>
    <asp:Label ID="lblTagName" runat="server"></asp:Label>
    <asp:TextBox ID="txtTagName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvTagName" runat="server" ErrorMessage="Group name is required" ControlToValidate="txtTagName" Display="Dynamic"></asp:RequiredFieldValidator>
    <table><tr><td id="tdRoleLabel" runat="server"></td></tr></table>
    <table><tr><td id="tdRoleField" runat="server"></td></tr></table>
    <asp:TextBox ID="txtRoles" runat="server"></asp:TextBox>
    <table><tr><td id="tdRoleExtra" runat="server"></td></tr></table>
    <table><tr><td id="tdBitMaskLabel" runat="server"></td></tr></table>
    <table><tr><td id="tdBitMaskField" runat="server"></td></tr></table>
    <asp:CheckBoxList ID="chkbitmask" runat="server"><asp:ListItem Value="1">Default role</asp:ListItem><asp:ListItem Value="2">Part of group</asp:ListItem><asp:ListItem Value="4">Leader</asp:ListItem><asp:ListItem Value="8">System admin</asp:ListItem></asp:CheckBoxList>
    <table><tr><td id="tdBitMaskExtra" runat="server"></td></tr></table>
    <asp:TextBox ID="txtDepth" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDispOrder" runat="server"></asp:TextBox>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsAdd" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <asp:DataGrid ID="dgFieldNames" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName"><Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="cbxField" runat="server" Visible='<%# Convert.ToInt32(Eval("SlashPos")) >= 0 %>' Checked='<%# Convert.ToInt32(Eval("Selected")) == 1 %>'></asp:CheckBox><input type="hidden" id="hPrevCheckStatus" runat="server" value='<%# Eval("Selected") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldName"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:Repeater ID="rptTargetMod" runat="server"><ItemTemplate><span><%# Eval("Description") %></span></ItemTemplate></asp:Repeater>
    <ic:iCheckBoxList ID="cblSecGroups" runat="server"></ic:iCheckBoxList>
    <asp:DropDownList ID="ddlTargetMod" runat="server" DataTextField="Description" DataValueField="Permission"></asp:DropDownList>
    <input type="hidden" id="hTM" runat="server" />
    <input type="hidden" id="hPrevCheckStatus" runat="server" />
    <igs:TargetPickerTextBox ID="txtSecurityTarget" runat="server"></igs:TargetPickerTextBox>
    <igs:TargetPickerTextBox ID="txtEditTarget" runat="server"></igs:TargetPickerTextBox>
    <igs:TargetPickerTextBox ID="txtViewTarget" runat="server"></igs:TargetPickerTextBox>
</form>
<script type="text/javascript">function ResetTM(ddl) { document.getElementById("hTM").value = ddl.value; }</script>
</body>
</html>

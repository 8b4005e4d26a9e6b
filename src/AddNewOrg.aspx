<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.AddNewOrg" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>AddNewOrg</title></head>
<body>
<form id="Form1" runat="server">
    <asp:CustomValidator ID="cvOrganisation" runat="server" Display="Dynamic" ErrorMessage="Organisation is required"></asp:CustomValidator>
    <asp:TextBox ID="txtOrganisation" runat="server"></asp:TextBox>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnMDetails" runat="server" Text="M Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnSDetails" runat="server" Text="S Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnBDetails" runat="server" Text="B Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnLDetails" runat="server" Text="L Details"></asp:LinkButton>
    <asp:Panel ID="pnMDetails" runat="server"></asp:Panel>
    <asp:TextBox ID="txtMPostalCode" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlMCountry" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtMHouseNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMUnitNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMStreet" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMState" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMBuilding" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMFax" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMTel2" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revMMEmail" runat="server" ControlToValidate="txtMEmail" Display="Dynamic" ErrorMessage="Invalid e-mail." ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtMEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revMWebsite" runat="server" ControlToValidate="txtMWebsite" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtMWebsite" runat="server"></asp:TextBox>
    <asp:Panel ID="pnSDetails" runat="server"></asp:Panel>
    <asp:TextBox ID="txtSPostalCode" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSCountry" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSHouseNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSUnitNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSStreet" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSState" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSBuilding" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSFax" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSTel2" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revSEmail" runat="server" ControlToValidate="txtSEmail" Display="Dynamic" ErrorMessage="Invalid e-mail." ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtSEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revSWebsite" runat="server" ControlToValidate="txtSWebsite" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtSWebsite" runat="server"></asp:TextBox>
    <asp:Panel ID="pnBDetails" runat="server"></asp:Panel>
    <asp:TextBox ID="txtBPostalCode" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlBCountry" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtBHouseNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBUnitNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBStreet" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBState" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBBuilding" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBFax" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBTel2" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revBEmail" runat="server" ControlToValidate="txtBEmail" Display="Dynamic" ErrorMessage="Invalid e-mail." ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtBEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revBWebsite" runat="server" ControlToValidate="txtBWebsite" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtBWebsite" runat="server"></asp:TextBox>
    <asp:Panel ID="pnLDetails" runat="server"></asp:Panel>
    <asp:CheckBox ID="cbxLogin" runat="server"></asp:CheckBox>
    <asp:TextBox ID="txtUsername" runat="server"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtCfmPwd" ControlToCompare="txtPwd" Display="Dynamic" ErrorMessage="The passwords do not match."></asp:CompareValidator>
    <asp:TextBox ID="txtPwd" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCfmPwd" runat="server"></asp:TextBox>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName"><Columns>
        <asp:BoundColumn DataField="FieldName"></asp:BoundColumn>
        <asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtTxt" runat="server"></asp:TextBox><pdp:DateTextBox ID="txtDte" runat="server"></pdp:DateTextBox><asp:DropDownList ID="ddllv" runat="server"></asp:DropDownList></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldType"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <asp:Button ID="btnClose" runat="server" Text="Close"></asp:Button>
    <asp:DataGrid ID="dgTags" runat="server" AutoGenerateColumns="False" DataKeyField="FullTagName"><Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="cbxTag" runat="server"></asp:CheckBox></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="TagName"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:DataGrid ID="dgDupRec" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID"><Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="cbxPick" runat="server" AutoPostBack="True"></asp:CheckBox><input type="hidden" id="hDispName" runat="server" value='<%# Eval("DisplayName") %>' /><input type="hidden" id="hLoginID" runat="server" value='<%# Eval("LoginID") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><asp:Literal ID="litDispName" runat="server"></asp:Literal></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="Organisation"></asp:BoundColumn>
        <asp:BoundColumn DataField="DND"></asp:BoundColumn>
        <asp:BoundColumn DataField="Contact"></asp:BoundColumn>
        <asp:BoundColumn DataField="Email"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:Button ID="btnCancel" runat="server" Text="Cancel"></asp:Button>
    <asp:Button ID="btnSaveAnyway" runat="server" Text="Save Anyway"></asp:Button>
    <asp:TextBox ID="txtAddress" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPAddress" runat="server"></asp:TextBox>
</form>
<script type="text/javascript">
function checkGroups() { if (document.querySelectorAll('input[name$="$cbxTag"]:checked').length > 0) return true; return confirm('No contact group is selected.\nDo you want to save without a contact group?'); }
function SetLogin() { var off = !document.getElementById('cbxLogin').checked; document.getElementById('txtUsername').disabled = off; document.getElementById('txtPwd').disabled = off; document.getElementById('txtCfmPwd').disabled = off; }
</script>
</body>
</html>

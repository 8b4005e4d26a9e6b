<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.AddNewOrg" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>AddNewOrg</title></head>
<body>
<form id="Form1" runat="server">
    <asp:CustomValidator ID="cvOrganisation" runat="server"></asp:CustomValidator>
    <asp:TextBox ID="txtOrganisation" runat="server"></asp:TextBox>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnMDetails" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lbnSDetails" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lbnBDetails" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lbnLDetails" runat="server"></asp:LinkButton>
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
    <asp:RegularExpressionValidator ID="revMMEmail" runat="server" ControlToValidate="txtMEmail" Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtMEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revMWebsite" runat="server" ControlToValidate="txtMWebsite" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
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
    <asp:RegularExpressionValidator ID="revSEmail" runat="server" ControlToValidate="txtSEmail" Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtSEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revSWebsite" runat="server" ControlToValidate="txtSWebsite" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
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
    <asp:RegularExpressionValidator ID="revBEmail" runat="server" ControlToValidate="txtBEmail" Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtBEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revBWebsite" runat="server" ControlToValidate="txtBWebsite" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtBWebsite" runat="server"></asp:TextBox>
    <asp:Panel ID="pnLDetails" runat="server"></asp:Panel>
    <asp:CheckBox ID="cbxLogin" runat="server"></asp:CheckBox>
    <asp:TextBox ID="txtUsername" runat="server"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtPwd" Display="Dynamic" Operator="DataTypeCheck" Type="String"></asp:CompareValidator>
    <asp:TextBox ID="txtPwd" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCfmPwd" runat="server"></asp:TextBox>
    <asp:DataGrid ID="dgField" runat="server"></asp:DataGrid>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server"></asp:Button>
    <asp:Button ID="btnClose" runat="server"></asp:Button>
    <asp:DataGrid ID="dgTags" runat="server"></asp:DataGrid>
    <asp:DataGrid ID="dgDupRec" runat="server"></asp:DataGrid>
    <asp:Button ID="btnCancel" runat="server"></asp:Button>
    <asp:Button ID="btnSaveAnyway" runat="server"></asp:Button>
    <asp:TextBox ID="txtAddress" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPAddress" runat="server"></asp:TextBox>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ORoleDetails2" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="tk" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>ORoleDetails2</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <input type="hidden" id="hMobileChange" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" value="0" />
    <input type="hidden" id="hHaveChanged" runat="server" />
    <input type="hidden" id="hScript" runat="server" />
    <input type="hidden" id="hOrgChanged" runat="server" value="0" />
    <input type="hidden" id="hRoleID" runat="server" />
    <input type="hidden" id="hChangeLog" runat="server" />
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <div id="PersonOrg" runat="server">
    <asp:Label ID="lblOrg" runat="server"></asp:Label>
    <ic:iDropDownList ID="ddlOrganisations" runat="server" AutoPostBack="True"></ic:iDropDownList>
    <asp:RequiredFieldValidator ID="rfOrganisation" runat="server" ControlToValidate="txtOrganisation" ErrorMessage="Organisation is required" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtOrganisation" runat="server"></asp:TextBox>
    <dv:draraVelPickerTextBox ID="txtRoleID" runat="server"></dv:draraVelPickerTextBox>
    <asp:TextBox ID="txtDesignation" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDepartment" runat="server"></asp:TextBox>
    </div>
    <div id="OrgType" runat="server"></div>
    <asp:Label ID="lblOrgType" runat="server"></asp:Label>
    <ic:iDropDownList ID="ddlOrgTypes" runat="server" AutoPostBack="True"></ic:iDropDownList>
    <asp:CheckBox ID="cbxUpdateAll" runat="server"></asp:CheckBox>
    <asp:TextBox ID="txtPostalCode" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlCountry" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtAddrP1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP3" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtState" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP4" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFax" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel2" runat="server"></asp:TextBox>
    <igs:RedirectImageButton ID="ibnQuickSMS" runat="server"></igs:RedirectImageButton>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:Label ID="spnEWF" runat="server"></asp:Label>
    <asp:RegularExpressionValidator ID="revEmail1" runat="server" ControlToValidate="txtEmail1" ErrorMessage="Invalid e-mail." Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtEmail1" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revEmail2" runat="server" ControlToValidate="txtEmail2" ErrorMessage="Invalid e-mail." Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtEmail2" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="rgvWebsite1" runat="server" ControlToValidate="txtWebsite1" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtWebsite1" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revWebsite1" runat="server" ControlToValidate="txtWebsite1" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtWebsite2" runat="server"></asp:TextBox>
    <table><tr id="trFiles" runat="server"><td></td></tr></table>
    <kb:QuickAttachFile ID="qafFiles" runat="server" ShowFileList="true"></kb:QuickAttachFile>
    <asp:Label ID="lblContactGroups" runat="server"></asp:Label>
    <dv:draraVelPickerGroupRole ID="grouproles" runat="server"></dv:draraVelPickerGroupRole>
    <asp:Button ID="btnsaveroles" runat="server" Text="Saveroles"></asp:Button>
    <asp:DataGrid ID="dgTag" runat="server" AutoGenerateColumns="False" DataKeyField="FullTagName"><Columns>
        <asp:BoundColumn DataField="TagName"></asp:BoundColumn>
        <asp:ButtonColumn CommandName="Delete" Text="Delete"></asp:ButtonColumn>
    </Columns></asp:DataGrid>
    <input type="reset" id="btnRevert" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <ic:SingleClickConfirmationButton ID="btnDeleteRole" runat="server" Text="Delete Role"></ic:SingleClickConfirmationButton>
    <table><tr><td id="pnField" runat="server"></td></tr></table>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName"><Columns>
        <asp:BoundColumn DataField="FieldName"></asp:BoundColumn>
        <asp:TemplateColumn><ItemTemplate><asp:Label ID="lblData" runat="server" Visible='<%# !(Eval("CanEdit").ToString() != "") %>'></asp:Label><asp:TextBox ID="txtTxt" runat="server" Visible='<%# Eval("CanEdit").ToString() != "" && Eval("FieldType").ToString() != "1" && Eval("FieldType").ToString() != "6" %>'></asp:TextBox><tk:RadDatePicker ID="txtDte" runat="server" Visible='<%# Eval("CanEdit").ToString() != "" && Eval("FieldType").ToString() == "1" %>'></tk:RadDatePicker><asp:PlaceHolder runat="server" Visible='<%# Eval("CanEdit").ToString() != "" && Eval("FieldType").ToString() == "6" %>'><asp:DropDownList ID="ddllv" runat="server"></asp:DropDownList></asp:PlaceHolder></ItemTemplate></asp:TemplateColumn>
        <asp:ButtonColumn CommandName="Delete" Text="Delete"></asp:ButtonColumn>
        <asp:BoundColumn DataField="FieldType"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:Button ID="btnFieldRevert" runat="server" Text="Field Revert"></asp:Button>
    <asp:Button ID="btnFieldSave" runat="server" Text="Field Save"></asp:Button>
    <igs:RedirectButton ID="rbnAddField" runat="server" Text="Add Field"></igs:RedirectButton>
    <asp:Panel ID="pnFieldGrid" runat="server"></asp:Panel>
    <script type="text/javascript" src="CtcClient.js"></script>
</form>
</body>
</html>

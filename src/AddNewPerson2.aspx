<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.AddNewPerson2" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>AddNewPerson2</title></head>
<body>
<form id="Form1" runat="server">
    <ic:iDropDownList ID="ddlTemplateID" runat="server"></ic:iDropDownList>
    <asp:RadioButtonList ID="rblTitle" runat="server"></asp:RadioButtonList>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtOtherName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSuffix" runat="server"></asp:TextBox>
    <asp:CustomValidator ID="cvName" runat="server" Display="Dynamic" ErrorMessage="Display Name is not entered."></asp:CustomValidator>
    <asp:TextBox ID="txtDisplayName" runat="server"></asp:TextBox>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnODetails" runat="server" Text="O Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnPDetails" runat="server" Text="P Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnLDetails" runat="server" Text="L Details"></asp:LinkButton>
    <asp:Panel ID="pnODetails" runat="server"></asp:Panel>
    <asp:CustomValidator ID="cvOrganisation" runat="server" Display="Dynamic" ErrorMessage="Organisation is required for the organisation details entered."></asp:CustomValidator>
    <asp:TextBox ID="txtOrganisation" runat="server"></asp:TextBox>
    <dv:draraVelPickerTextBox ID="txtRoleID" runat="server"></dv:draraVelPickerTextBox>
    <asp:TextBox ID="txtDesignation" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDepartment" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPostalCode" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlCountry" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtHouseNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtUnitNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtStreet" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtState" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtBuilding" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFax" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revEmail" runat="server" ControlToValidate="txtEmail" Display="Dynamic" ErrorMessage="Invalid e-mail." ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revWebsite" runat="server" ControlToValidate="txtWebsite" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtWebsite" runat="server"></asp:TextBox>
    <asp:Panel ID="pnPDetails" runat="server"></asp:Panel>
    <asp:TextBox ID="txtID" runat="server"></asp:TextBox>
    <asp:Label ID="LblEntityKeyType" runat="server"></asp:Label>
    <asp:RadioButtonList ID="rblSex" runat="server"><asp:ListItem Value="M">Male</asp:ListItem><asp:ListItem Value="F">Female</asp:ListItem></asp:RadioButtonList>
    <asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox>
    <asp:CustomValidator ID="cvBirthday" runat="server" Display="Dynamic" ErrorMessage="Invalid birthday year."></asp:CustomValidator>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"><asp:ListItem Value="">Day</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem><asp:ListItem>24</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>26</asp:ListItem><asp:ListItem>27</asp:ListItem><asp:ListItem>28</asp:ListItem><asp:ListItem>29</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>31</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"><asp:ListItem Value="">Month</asp:ListItem><asp:ListItem Value="1">Jan</asp:ListItem><asp:ListItem Value="2">Feb</asp:ListItem><asp:ListItem Value="3">Mar</asp:ListItem><asp:ListItem Value="4">Apr</asp:ListItem><asp:ListItem Value="5">May</asp:ListItem><asp:ListItem Value="6">Jun</asp:ListItem><asp:ListItem Value="7">Jul</asp:ListItem><asp:ListItem Value="8">Aug</asp:ListItem><asp:ListItem Value="9">Sep</asp:ListItem><asp:ListItem Value="10">Oct</asp:ListItem><asp:ListItem Value="11">Nov</asp:ListItem><asp:ListItem Value="12">Dec</asp:ListItem></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPPostalCode" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlPCountry" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtPHouseNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPUnitNo" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPStreet" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPState" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPBuilding" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPFax" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPTel2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPMobile" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revPEmail" runat="server" ControlToValidate="txtPEmail" Display="Dynamic" ErrorMessage="Invalid e-mail." ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtPEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revPWebsite" runat="server" ControlToValidate="txtPWebsite" Display="Dynamic" ErrorMessage="Invalid website." ValidationExpression="(http(s)?://)?([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?"></asp:RegularExpressionValidator>
    <asp:TextBox ID="txtPWebsite" runat="server"></asp:TextBox>
    <asp:Panel ID="pnLDetails" runat="server"></asp:Panel>
    <asp:CheckBox ID="cbxLogin" runat="server"></asp:CheckBox>
    <asp:TextBox ID="txtUsername" runat="server"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtCfmPwd" ControlToCompare="txtPwd" Display="Dynamic" ErrorMessage="The passwords do not match."></asp:CompareValidator>
    <asp:TextBox ID="txtPwd" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCfmPwd" runat="server"></asp:TextBox>
    <dv:draraVelPickerGroupRole ID="grouproles" runat="server"></dv:draraVelPickerGroupRole>
    <asp:Button ID="btnsaveroles" runat="server" Text="Saveroles"></asp:Button>
    <asp:DataGrid ID="dgcontactgroup" runat="server" AutoGenerateColumns="False" DataKeyField="cltagnames"><Columns>
        <asp:BoundColumn DataField="clgrouproles"></asp:BoundColumn>
        <asp:ButtonColumn CommandName="Delete" Text="Delete"></asp:ButtonColumn>
    </Columns></asp:DataGrid>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="False" DataKeyField="FullFieldName"><Columns>
        <asp:BoundColumn DataField="FieldName"></asp:BoundColumn>
        <asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtTxt" runat="server"></asp:TextBox><pdp:DateTextBox ID="txtDte" runat="server"></pdp:DateTextBox><asp:DropDownList ID="ddllv" runat="server"></asp:DropDownList></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FieldType"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <asp:Button ID="btnClose" runat="server" Text="Close"></asp:Button>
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
function checkGroups() { var g = document.getElementById('dgcontactgroup'); if (g && g.getElementsByTagName('a').length > 0) return true; return confirm('No contact group is added.\nDo you want to save without a contact group?'); }
function SetLogin() { var off = !document.getElementById('cbxLogin').checked; document.getElementById('txtUsername').disabled = off; document.getElementById('txtPwd').disabled = off; document.getElementById('txtCfmPwd').disabled = off; }
</script>
</body>
</html>

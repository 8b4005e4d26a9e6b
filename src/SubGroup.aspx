<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SubGroup" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<html>
<head runat="server"><title>SubGroup</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="Label1" runat="server" Text="Create a sub-group"></asp:Label>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="ValidationSummary1" runat="server"></asp:ValidationSummary>
    Name <asp:TextBox ID="txtName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" Display="Dynamic" ErrorMessage="Name is required">*</asp:RequiredFieldValidator>
    Description <asp:TextBox ID="txtDesc" runat="server" TextMode="MultiLine"></asp:TextBox>
    Type <ic:iDropDownList ID="ddlGroupType" runat="server" AutoPostBack="true"></ic:iDropDownList>
    <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ddlGroupType" Display="Dynamic" ErrorMessage="Group type is required">*</asp:RequiredFieldValidator>
    <asp:GridView ID="dgRoles" runat="server" AutoGenerateColumns="false">
        <Columns>
            <asp:TemplateField HeaderText="Create"><ItemTemplate><asp:CheckBox ID="chkCreate" runat="server" Checked="true" /></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="GroupRole" HeaderText="Role" />
            <asp:TemplateField HeaderText="Person"><ItemTemplate><dv:draraVelPickerACTB ID="actbDef" runat="server" /><asp:LinkButton ID="lbnClear" runat="server" CommandName="ClearText" CausesValidation="false" Text="Clear" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lblGroupRoleBitMask" runat="server" style="display:none" /><asp:Label ID="lblGroupDepth" runat="server" style="display:none" /></ItemTemplate></asp:TemplateField>
            <asp:BoundField DataField="SpecialRole" />
        </Columns>
    </asp:GridView>
    <ic:SingleClickButton ID="btnSave" runat="server" Text="Save"></ic:SingleClickButton>
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false"></asp:Button>
</form>
</body>
</html>

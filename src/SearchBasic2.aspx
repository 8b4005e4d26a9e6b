<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SearchBasic2" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>SearchBasic2</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblPageTitle" runat="server"></asp:Label>
    <asp:Label ID="lblPageTitleCaption" runat="server"></asp:Label>
    <asp:Panel ID="pnSearch" runat="server"></asp:Panel>
    <asp:Label ID="lblSL" runat="server"></asp:Label>
    <asp:LinkButton ID="lbnDefault" runat="server" Text="Default"></asp:LinkButton>
    <ic:iDropDownList ID="ddlSearch1" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch1" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSearch2" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch2" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSearch3" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch3" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSearch4" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch4" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlGroupTypes" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtGroupRole" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlGroupRole" runat="server"></ic:iDropDownList>
    <ic:iDropDownList ID="ddlGroups" runat="server"></ic:iDropDownList>
    <dv:draraVelPickerGRTB ID="grtbGroups" runat="server"></dv:draraVelPickerGRTB>
    <asp:CheckBox ID="cbxIncludeSubgroups" runat="server"></asp:CheckBox>
    <asp:DropDownList ID="ddlGroupDepth" runat="server"><asp:ListItem Value="&gt;= 0">All levels</asp:ListItem><asp:ListItem Value="&lt;= 1">1 level</asp:ListItem><asp:ListItem Value="&lt;= 2">2 levels</asp:ListItem></asp:DropDownList>
    <ic:iDropDownList ID="ddlTagNames" runat="server"></ic:iDropDownList>
    <asp:CheckBox ID="cbxGroupLeaders" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxGroupMembers" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxGroupNonMembers" runat="server"></asp:CheckBox>
    <asp:RadioButton ID="rbtnRelationshipIsA" runat="server"></asp:RadioButton>
    <ic:iDropDownList ID="ddlRelationshipIsA" runat="server"></ic:iDropDownList>
    <asp:RadioButton ID="rbtnRelationshipOf" runat="server"></asp:RadioButton>
    <ic:iDropDownList ID="ddlRelationshipOf" runat="server"></ic:iDropDownList>
    <asp:CheckBox ID="chkIndividual" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkOrganisation" runat="server"></asp:CheckBox>
    <asp:CheckBoxList ID="chkListIndividual" runat="server"></asp:CheckBoxList>
    <asp:CheckBoxList ID="chkListOrganisation" runat="server"></asp:CheckBoxList>
    <asp:CheckBox ID="chkAttended" runat="server"></asp:CheckBox>
    <ic:iDropDownList ID="ddlAchievements" runat="server"></ic:iDropDownList>
    <ic:iDropDownList ID="ddlResult" runat="server"></ic:iDropDownList>
    <asp:CheckBox ID="chkNotAttend" runat="server"></asp:CheckBox>
    <ic:iDropDownList ID="ddlNotAttendAchievements" runat="server"></ic:iDropDownList>
    <asp:Button ID="btnSearch" runat="server" Text="Search"></asp:Button>
    <asp:RadioButtonList ID="rblSearchOptions" runat="server"><asp:ListItem Value="1" Selected="True">New search</asp:ListItem><asp:ListItem Value="2">Search within results</asp:ListItem></asp:RadioButtonList>
    <ic:SingleClickConfirmationButton ID="btnClearSL" runat="server" Text="Clear SL"></ic:SingleClickConfirmationButton>
    <asp:Button ID="btnViewSL" runat="server" Text="View SL"></asp:Button>
    <igs:RedirectButton ID="btnMsgSL" runat="server" Text="Msg SL" URL="EventScheduler.aspx?MS=Email"></igs:RedirectButton>
    <igs:RedirectButton ID="btnSMSSL" runat="server" Text="SMSSL" URL="EventScheduler.aspx?MS=SMS"></igs:RedirectButton>
    <asp:Button ID="btnSaveSL" runat="server" Text="Save SL"></asp:Button>
    <asp:Button ID="btnRemoveSL" runat="server" Text="Remove SL"></asp:Button>
    <asp:Button ID="btnIntersectSL" runat="server" Text="Intersect SL"></asp:Button>
    <input type="hidden" id="hCSID" runat="server" />
    <asp:CheckBox ID="cbxAHide" runat="server"></asp:CheckBox>
    <asp:Button ID="btnViewTog" runat="server" Text="View Tog"></asp:Button>
    <asp:CheckBox ID="cbxSaveSL" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxRemoveSL" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxIntersectSL" runat="server"></asp:CheckBox>
    <script type="text/javascript" src="CtcClient.js"></script>
    <script type="text/javascript">function ChangeDisplay(b) { TogglePanels(b, ['pnSearch'], '66'); }</script>
</form>
</body>
</html>

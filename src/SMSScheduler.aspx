<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SMSScheduler" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>SMSScheduler</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblSL" runat="server"></asp:Label>
    <asp:Label ID="lblInfo" runat="server"></asp:Label>
    <asp:RadioButtonList ID="rblType" runat="server"></asp:RadioButtonList>
    <dv:draraVelPickerGRTB ID="grtbGroups" runat="server"></dv:draraVelPickerGRTB>
    <asp:DropDownList ID="ddlGroupDepth" runat="server"></asp:DropDownList>
    <asp:CheckBox ID="cbxGroupLeaders" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxGroupMembers" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxGroupNonMembers" runat="server"></asp:CheckBox>
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <table><tr><td id="tdMsg" runat="server"></td></tr></table>
    <asp:LinkButton ID="lbnPreview" runat="server"></asp:LinkButton>
    <table><tr><td id="tdMsgDetails" runat="server"></td></tr></table>
    <asp:TextBox ID="txtmsg" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTestSend" runat="server"></asp:TextBox>
    <ic:SingleClickConfirmationButton ID="btnTestSend" runat="server"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnSend" runat="server"></ic:SingleClickConfirmationButton>
    <asp:Literal ID="litPKey" runat="server"></asp:Literal>
</form>
</body>
</html>

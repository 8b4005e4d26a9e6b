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
    <asp:RadioButtonList ID="rblType" runat="server" AutoPostBack="true"><asp:ListItem Value="rbnshortlist" Selected="True">Shortlist</asp:ListItem><asp:ListItem Value="rbngroup">Contact group</asp:ListItem></asp:RadioButtonList>
    <dv:draraVelPickerGRTB ID="grtbGroups" runat="server"></dv:draraVelPickerGRTB>
    <asp:DropDownList ID="ddlGroupDepth" runat="server"></asp:DropDownList>
    <asp:CheckBox ID="cbxGroupLeaders" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxGroupMembers" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="cbxGroupNonMembers" runat="server"></asp:CheckBox>
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic" ErrorMessage="Subject is required."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <table><tr><td id="tdMsg" runat="server"></td></tr></table>
    <asp:LinkButton ID="lbnPreview" runat="server" Text="Preview"></asp:LinkButton>
    <table><tr><td id="tdMsgDetails" runat="server"></td></tr></table>
    <asp:TextBox ID="txtmsg" runat="server" TextMode="MultiLine"></asp:TextBox>
    <asp:TextBox ID="txtTestSend" runat="server"></asp:TextBox>
    <ic:SingleClickConfirmationButton ID="btnTestSend" runat="server" Text="Test Send" ConfirmationMessage="Send a test message to these numbers?"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnSend" runat="server" Text="Send"></ic:SingleClickConfirmationButton>
    <asp:Literal ID="litPKey" runat="server"></asp:Literal>
</form>
</body>
</html>

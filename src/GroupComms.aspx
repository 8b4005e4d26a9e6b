<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupComms" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>GroupComms</title></head>
<body>
<form id="GroupCommsForm" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <telerik:RadFormDecorator ID="RadFormDecorator1" runat="server"></telerik:RadFormDecorator>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblInfo" runat="server"></asp:Label>
    <asp:CheckBoxList ID="cblGroupRoleName" runat="server"></asp:CheckBoxList>
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <table><tr id="trEAddName" runat="server"><td></td></tr></table>
    <asp:TextBox ID="txtSenderName" runat="server"></asp:TextBox>
    <table><tr id="trEAdd" runat="server"><td></td></tr></table>
    <asp:RegularExpressionValidator ID="revReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtReplyAdd" runat="server"></asp:TextBox>
    <table><tr><td id="tdMsg" runat="server"></td></tr></table>
    <asp:LinkButton ID="lbnPreview" runat="server"></asp:LinkButton>
    <asp:RequiredFieldValidator ID="rfUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:RegularExpressionValidator ID="revUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic" ValidationExpression=".*"></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfvKBURL" runat="server" ControlToValidate="txtKBURL" Display="Dynamic"></asp:RequiredFieldValidator>
    <table><tr><td id="tdMsgDetails" runat="server"></td></tr></table>
    <asp:RadioButton ID="rbnExURL" runat="server"></asp:RadioButton>
    <asp:TextBox ID="txtUrlMsg" runat="server"></asp:TextBox>
    <asp:RadioButton ID="rbnKBURL" runat="server"></asp:RadioButton>
    <asp:TextBox ID="txtKBURL" runat="server"></asp:TextBox>
    <kb:RichTextAttachFile ID="rtaEdit" runat="server"></kb:RichTextAttachFile>
    <div id="frmPreview" runat="server"></div>
    <asp:TextBox ID="txtTestSend" runat="server"></asp:TextBox>
    <ic:SingleClickConfirmationButton ID="btnTestSend" runat="server"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnSend" runat="server"></ic:SingleClickConfirmationButton>
    <asp:Literal ID="litPKey" runat="server"></asp:Literal>
</form>
</body>
</html>

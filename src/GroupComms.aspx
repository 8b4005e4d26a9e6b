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
    Send to: <asp:CheckBoxList ID="cblGroupRoleName" runat="server" DataTextField="RoleName" DataValueField="RoleName" RepeatDirection="Horizontal"></asp:CheckBoxList>
    Subject <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic" ErrorMessage="Please enter the subject">*</asp:RequiredFieldValidator>
    <table><tr id="trEAddName" runat="server"><td>Sender name</td><td><asp:TextBox ID="txtSenderName" runat="server"></asp:TextBox></td></tr>
    <tr id="trEAdd" runat="server"><td>Reply address</td><td><asp:TextBox ID="txtReplyAdd" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid reply address">*</asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic" ErrorMessage="Please enter the reply address">*</asp:RequiredFieldValidator></td></tr></table>
    <table><tr><td id="tdMsg" runat="server"></td></tr></table>
    <asp:LinkButton ID="lbnPreview" runat="server" Text="Preview" CausesValidation="false" OnClientClick="var u = document.getElementById(document.getElementById('rbnKBURL').checked ? 'txtKBURL' : 'txtUrlMsg').value; ShowPreview(u); return false;"></asp:LinkButton>
    <asp:RequiredFieldValidator ID="rfUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic" Enabled="false" ErrorMessage="Please enter the URL"></asp:RequiredFieldValidator>
    <asp:RegularExpressionValidator ID="revUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic" ValidationExpression="https?://.+" ErrorMessage="Please enter a valid URL">*</asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfvKBURL" runat="server" ControlToValidate="txtKBURL" Display="Dynamic" Enabled="false" ErrorMessage="Please attach the file"></asp:RequiredFieldValidator>
    <table><tr><td id="tdMsgDetails" runat="server"></td></tr></table>
    <asp:RadioButton ID="rbnExURL" runat="server" Checked="true" GroupName="MsgSrc" Text="Web page"></asp:RadioButton>
    <asp:TextBox ID="txtUrlMsg" runat="server"></asp:TextBox>
    <asp:RadioButton ID="rbnKBURL" runat="server" GroupName="MsgSrc" Text="Attached file"></asp:RadioButton>
    <asp:TextBox ID="txtKBURL" runat="server"></asp:TextBox>
    <kb:RichTextAttachFile ID="rtaEdit" runat="server"></kb:RichTextAttachFile>
    <iframe id="frmPreview" runat="server"></iframe>
    Test to <asp:TextBox ID="txtTestSend" runat="server"></asp:TextBox>
    <ic:SingleClickConfirmationButton ID="btnTestSend" runat="server" Text="Test send"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnSend" runat="server" Text="Send"></ic:SingleClickConfirmationButton>
    <asp:Literal ID="litPKey" runat="server"></asp:Literal>
    <script type="text/javascript" src="CtcClient.js"></script>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SngContact" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>SngContact</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hSTabLink" runat="server" />
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Label ID="lblName" runat="server"></asp:Label>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnMain" runat="server" Text="Main"></asp:LinkButton>
    <asp:LinkButton ID="lbnReminder" runat="server" Text="Reminder"></asp:LinkButton>
    <asp:Panel ID="pnMain" runat="server"></asp:Panel>
    <ic:iDropDownList ID="ddlType" runat="server" AutoPostBack="true" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'Medium' ORDER BY LookupID"></ic:iDropDownList>
    <ic:iDropDownList ID="ddlOrganisation" runat="server" AutoPostBack="true"></ic:iDropDownList>
    <asp:DropDownList ID="ddlContactedVia" runat="server"></asp:DropDownList>
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic" ErrorMessage="Subject is required."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <table><tr id="trEAdd" runat="server"><td></td></tr></table>
    <asp:Label ID="lblReplyAdd" runat="server"></asp:Label>
    <asp:RegularExpressionValidator ID="revReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic" ValidationExpression="[^@\s|]+@[^@\s|]+\.[^@\s|]+(\|.*)?" ErrorMessage="Reply address is not a valid e-mail address."></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic" ErrorMessage="Reply address is required."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtReplyAdd" runat="server"></asp:TextBox>
    <table><tr><td id="tdMsg" runat="server"></td></tr></table>
    <asp:Label ID="lblTxtMsg" runat="server"></asp:Label>
    <asp:RequiredFieldValidator ID="rfTxtMsg" runat="server" ControlToValidate="txtMsg" Display="Dynamic" ErrorMessage="Message is required."></asp:RequiredFieldValidator>
    <asp:RequiredFieldValidator ID="rfUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic" ErrorMessage="Message URL is required."></asp:RequiredFieldValidator>
    <asp:RegularExpressionValidator ID="revUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic" ValidationExpression="(https?://|/).*" ErrorMessage="Message URL must start with http://, https:// or /."></asp:RegularExpressionValidator>
    <table><tr><td id="tdMsgDetails" runat="server"></td></tr></table>
    <asp:TextBox ID="txtUrlMsg" runat="server"></asp:TextBox>
    <asp:LinkButton ID="lbnPreview" runat="server" Text="Preview"></asp:LinkButton>
    <kb:RichTextAttachFile ID="rtaEdit" runat="server"></kb:RichTextAttachFile>
    <iframe id="frmPreview" runat="server"></iframe>
    <asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine"></asp:TextBox>
    <span id="spnWordCount"></span>
    <asp:Label ID="lblTargetDate" runat="server"></asp:Label>
    <pdp:DateTextBox ID="txtTargetDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtTargetTime" runat="server" xDateTextBoxID="txtTargetDate"></pdp:TimeOfDayTextBox>
    <ic:SingleClickButton ID="btnSend" runat="server" Text="Send"></ic:SingleClickButton>
    <asp:Button ID="btnClose" runat="server" Text="Close"></asp:Button>
    <asp:Panel ID="pnReminder" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgReminders" runat="server" AutoGenerateColumns="false" DataKeyField="Index">
        <Columns>
            <asp:BoundColumn DataField="DisplayName" HeaderText="Remind"></asp:BoundColumn>
            <asp:BoundColumn DataField="TargetDate" HeaderText="On" DataFormatString="{0:d MMM yyyy HH:mm}"></asp:BoundColumn>
            <asp:BoundColumn DataField="Medium" HeaderText="Via"></asp:BoundColumn>
            <asp:BoundColumn DataField="Message" HeaderText="Message"></asp:BoundColumn>
            <asp:TemplateColumn><ItemTemplate>
                <pdp:DateTextBox ID="txtRemindDate" runat="server"></pdp:DateTextBox>
                <pdp:TimeOfDayTextBox ID="txtRemindTime" runat="server" xDateTextBoxID="txtRemindDate"></pdp:TimeOfDayTextBox>
                <img id="imgRemind" runat="server" alt="" />
                <asp:DropDownList ID="ddlVia" runat="server"><asp:ListItem>Email</asp:ListItem><asp:ListItem>SMS</asp:ListItem></asp:DropDownList>
                <asp:TextBox ID="txtReminderMsg" runat="server"></asp:TextBox>
            </ItemTemplate></asp:TemplateColumn>
            <asp:ButtonColumn CommandName="Edit" Text="Edit"></asp:ButtonColumn>
            <asp:ButtonColumn CommandName="Update" Text="Update"></asp:ButtonColumn>
            <asp:ButtonColumn CommandName="Cancel" Text="Cancel"></asp:ButtonColumn>
            <asp:ButtonColumn CommandName="Duplicate" Text="Duplicate"></asp:ButtonColumn>
            <asp:ButtonColumn CommandName="Delete" Text="Delete"></asp:ButtonColumn>
        </Columns>
    </asp:DataGrid>
    <dv:draraVelPickerTextBox ID="txtRoleID" runat="server"></dv:draraVelPickerTextBox>
    <asp:DropDownList ID="ddlRemindVia" runat="server"><asp:ListItem>Email</asp:ListItem><asp:ListItem>SMS</asp:ListItem></asp:DropDownList>
    <pdp:DateTextBox ID="txtReminderDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtReminderTime" runat="server" xDateTextBoxID="txtReminderDate"></pdp:TimeOfDayTextBox>
    <asp:TextBox ID="txtReminderMessage" runat="server"></asp:TextBox>
    <ic:SingleClickButton ID="btnNewReminder" runat="server" Text="New Reminder"></ic:SingleClickButton>
    <asp:TextBox ID="txtReminderMassage" runat="server"></asp:TextBox>
    <script type="text/javascript" src="CtcClient.js"></script>
    <script type="text/javascript">/* called by btnSend */
        function checkURL(base, f) {
            var u = document.getElementById('txtUrlMsg');
            if (!f || !u || f.value < 0) return true;
            if (u.value == '') { u.value = base + f.value; return true; }
            return u.value.indexOf(base + f.value) >= 0 || confirm('The message URL does not link the saved message, which will be deleted.\nSend anyway?'); }</script>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EventScheduler" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>EventScheduler</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblSL" runat="server"></asp:Label>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnMsg" runat="server" Text="Msg"></asp:LinkButton>
    <asp:LinkButton ID="lbnSchedule" runat="server" Text="Schedule"></asp:LinkButton>
    <asp:Panel ID="pnMsg" runat="server"></asp:Panel>
    <asp:Label ID="lblInfo" runat="server"></asp:Label>
    <asp:Literal ID="litType" runat="server"></asp:Literal>
    <ic:iDropDownList ID="ddlType" runat="server" DataValueField="DispOrder" DataTextField="Description" SQLString="SELECT DispOrder, Description FROM tblCtcLookup WHERE LookupCat = 'MassSend' ORDER BY DispOrder"></ic:iDropDownList>
    <ic:iDropDownList ID="ddlTagNames" runat="server"></ic:iDropDownList>
    <asp:DropDownList ID="ddlCond" runat="server"></asp:DropDownList>
    <ic:iDropDownList ID="ddlFilterTagNames" runat="server"></ic:iDropDownList>
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ErrorMessage="Please enter the subject" ControlToValidate="txtSubject" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <table><tr id="trEAddName" runat="server"><td></td></tr></table>
    <asp:TextBox ID="txtSenderName" runat="server"></asp:TextBox>
    <table><tr id="trEAdd" runat="server"><td></td></tr></table>
    <asp:RegularExpressionValidator ID="revReplyAdd" runat="server" ControlToValidate="txtReplyAdd" Display="Dynamic" ErrorMessage="Please enter a valid reply e-mail address" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfReplyAdd" runat="server" ErrorMessage="Please enter the reply e-mail address" ControlToValidate="txtReplyAdd" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtReplyAdd" runat="server"></asp:TextBox>
    <asp:Label ID="lblSvcIndex" runat="server"></asp:Label>
    <ic:iDropDownList ID="iddlSvcIndex" runat="server"></ic:iDropDownList>
    <table><tr><td id="tdMsg" runat="server"></td></tr></table>
    <asp:LinkButton ID="lbnPreview" runat="server" Text="Preview"></asp:LinkButton>
    <asp:RequiredFieldValidator ID="rfTxtMsg" runat="server" ControlToValidate="txtMsg" Display="Dynamic" ErrorMessage="Please enter the message"></asp:RequiredFieldValidator>
    <asp:RequiredFieldValidator ID="rfUrlMsg" runat="server" ErrorMessage="Please enter the URL" ControlToValidate="txtUrlMsg" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:RegularExpressionValidator ID="revUrlMsg" runat="server" ControlToValidate="txtUrlMsg" Display="Dynamic" ErrorMessage="Please enter a valid URL" ValidationExpression="https?://([\w-]+\.)+[\w-]+(:\d+)?(/\S*)?"></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfvKBURL" runat="server" ErrorMessage="Please enter the message content" ControlToValidate="txtKBURL" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:RequiredFieldValidator ID="rfvReportURL" runat="server" ErrorMessage="Please select a report" ControlToValidate="txtReportURL" Display="Dynamic"></asp:RequiredFieldValidator>
    <table><tr><td id="tdMsgDetails" runat="server"></td></tr></table>
    <asp:RadioButton ID="rbnExURL" runat="server" GroupName="grpURL"></asp:RadioButton>
    <asp:TextBox ID="txtUrlMsg" runat="server"></asp:TextBox>
    <asp:RadioButton ID="rbnKBURL" runat="server" GroupName="grpURL" Checked="true"></asp:RadioButton>
    <asp:TextBox ID="txtKBURL" runat="server"></asp:TextBox>
    <kb:RichTextAttachFile ID="rtaEdit" runat="server"></kb:RichTextAttachFile>
    <asp:RadioButton ID="rbnReportURL" runat="server" GroupName="grpURL"></asp:RadioButton>
    <asp:TextBox ID="txtReportURL" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlReport" runat="server" DataTextField="ReportName" DataValueField="URL"></asp:DropDownList>
    <iframe id="frmPreview" runat="server"></iframe>
    <asp:TextBox ID="txtMsg" runat="server"></asp:TextBox>
    <span id="spnWordCount"></span>
    <asp:Panel ID="pnSchedule" runat="server"></asp:Panel>
    <asp:RadioButton ID="rbnMS" runat="server" GroupName="grpWhen" Checked="true"></asp:RadioButton>
    <pdp:DateTextBox ID="txtTargetDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtTargetTime" runat="server" xDateTextBoxID="txtTargetDate"></pdp:TimeOfDayTextBox>
    <asp:RadioButton ID="rbnEV" runat="server" GroupName="grpWhen"></asp:RadioButton>
    <pdp:DateTextBox ID="txtDateFrom" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtTimeFrom" runat="server" xDateTextBoxID="txtDateFrom"></pdp:TimeOfDayTextBox>
    <pdp:DateTextBox ID="txtDateTo" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtTimeTo" runat="server" xDateTextBoxID="txtDateTo"></pdp:TimeOfDayTextBox>
    <ic:iDropDownList ID="ddlERepType" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'Frequency' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:RadioButton ID="rbnFSD" runat="server" GroupName="grpSpecial"></asp:RadioButton>
    <asp:Label ID="lblFSD" runat="server"></asp:Label>
    <asp:RadioButton ID="rbnFED" runat="server" GroupName="grpSpecial"></asp:RadioButton>
    <ic:iDropDownList ID="ddlSpecialDates" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'SpecialDateEvents' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:TextBox ID="txtDateMod" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlDateMod" runat="server"><asp:ListItem Value="1">Minutes</asp:ListItem><asp:ListItem Value="60">Hours</asp:ListItem><asp:ListItem Value="1440">Days</asp:ListItem><asp:ListItem Value="10080">Weeks</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlBeforeAfter" runat="server"><asp:ListItem Value="-1">Before</asp:ListItem><asp:ListItem Value="1">After</asp:ListItem></asp:DropDownList>
    <asp:CustomValidator ID="cvDateMod" runat="server" ErrorMessage="Invalid date offset"></asp:CustomValidator>
    <ic:SingleClickConfirmationButton ID="btnSend" runat="server" Text="Send"></ic:SingleClickConfirmationButton>
    <input type="button" id="Test" runat="server" />
    <asp:Label ID="lblTestMsg" runat="server"></asp:Label>
    <asp:TextBox ID="txtTestRecipient" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfTestRecipient" runat="server" ErrorMessage="Please enter the test recipient" ControlToValidate="txtTestRecipient" Display="Dynamic"></asp:RequiredFieldValidator>
    <ic:SingleClickButton ID="btnTest" runat="server" Text="Test"></ic:SingleClickButton>
    <input type="hidden" id="hSTabLink" runat="server" />
    <input type="hidden" id="hUnseen" runat="server" />
    <input type="hidden" id="hType" runat="server" />
    <asp:Literal ID="litPKey" runat="server"></asp:Literal>
    <script type="text/javascript" src="CtcClient.js"></script>
    <script type="text/javascript">/* called by the page's own scripts (btnSend, btnTest, txtMsg, lbnPreview, ddlReport, rbnMS/rbnEV, rbnFSD/rbnFED, the URL radios) */
        function SetDisabled(ids, off) { for (var i = 0; i < ids.length; i++) { var c = document.getElementById(ids[i]); if (c) c.disabled = off; } }
        function CheckSend() {
            var ev = document.getElementById('rbnEV').checked, d = document.getElementById(ev ? 'txtDateFrom' : 'txtTargetDate');
            if (d.value == '') { alert(ev ? 'Valid From date is required' : 'Send After date is required'); d.focus(); return false; }
            return true; }
        function MSorEV(w) {
            SetDisabled(['txtTargetDate', 'txtTargetTime'], w != 'MS');
            SetDisabled(['txtDateFrom', 'txtTimeFrom', 'txtDateTo', 'txtTimeTo', 'ddlERepType', 'rbnFSD', 'rbnFED'], w != 'EV');
            if (w == 'EV') SDorED(); else SetDisabled(['ddlSpecialDates', 'txtDateMod', 'ddlDateMod', 'ddlBeforeAfter'], true); }
        function SDorED() { SetDisabled(['ddlSpecialDates', 'txtDateMod', 'ddlDateMod', 'ddlBeforeAfter'], !document.getElementById('rbnFED').checked); }
        function ResetToMe(r) {
            SetDisabled(['txtUrlMsg'], r.id != 'rbnExURL');
            SetDisabled(['txtKBURL'], r.id != 'rbnKBURL');
            SetDisabled(['txtReportURL', 'ddlReport'], r.id != 'rbnReportURL'); }
        function CheckTest() {
            var t = document.getElementById('txtTestRecipient');
            if (t.value.replace(/\s/g, '') == '') { alert('Please enter the test recipient'); t.focus(); return false; }
            return true; }
        function setReportURL(d) { document.getElementById('txtReportURL').value = d.selectedIndex > 0 ? d.value : ''; }
        function doPreview() {
            var r = document.getElementById('rbnReportURL'), k = document.getElementById('rbnKBURL');
            var u = document.getElementById(r && r.checked ? 'txtReportURL' : k && k.checked ? 'txtKBURL' : 'txtUrlMsg').value;
            if (u == '') { alert('Please enter the message URL'); return; }
            if (r && r.checked && typeof PKey != 'undefined') u += (u.indexOf('?') < 0 ? '?' : '&') + 'PKey=' + encodeURIComponent(PKey);
            ShowPreview(u); }</script>
</form>
</body>
</html>

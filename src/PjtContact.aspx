<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.PjtContact" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>PjtContact</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hSTabLink" runat="server" />
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:Label ID="lblName" runat="server"></asp:Label>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnMain" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lbnReminder" runat="server"></asp:LinkButton>
    <asp:Panel ID="pnMain" runat="server"></asp:Panel>
    <asp:Label ID="lblTargetDate" runat="server"></asp:Label>
    <pdp:DateTextBox ID="txtTargetDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtTargetTime" runat="server" xDateTextBoxID="txtTargetDate"></pdp:TimeOfDayTextBox>
    <asp:TextBox ID="txtNewRecp" runat="server"></asp:TextBox>
    <dv:draraVelPickerTextBox ID="txtNewRecipient" runat="server"></dv:draraVelPickerTextBox>
    <asp:TextBox ID="txtRecipient" runat="server"></asp:TextBox>
    <input type="hidden" id="hRecipients" runat="server" />
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlFileList" runat="server"></asp:DropDownList>
    <kb:RichTextEditCtrl ID="rteMessage" runat="server"></kb:RichTextEditCtrl>
    <input type="hidden" id="hShowRecp" runat="server" />
    <asp:DataGrid ID="dgRecipients" runat="server"></asp:DataGrid>
    <asp:Panel ID="pnReminder" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgReminders" runat="server"></asp:DataGrid>
    <asp:LinkButton ID="lbnInsertAllReminder" runat="server"></asp:LinkButton>
    <asp:TextBox ID="txtReminderPersonName" runat="server"></asp:TextBox>
    <dv:draraVelPickerTextBox ID="txtRoleID" runat="server"></dv:draraVelPickerTextBox>
    <asp:DropDownList ID="ddlRemindVia" runat="server"></asp:DropDownList>
    <pdp:DateTextBox ID="txtReminderDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtReminderTime" runat="server" xDateTextBoxID="txtReminderDate"></pdp:TimeOfDayTextBox>
    <asp:TextBox ID="txtReminderMessage" runat="server"></asp:TextBox>
    <ic:SingleClickButton ID="btnNewReminder" runat="server"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnSend" runat="server"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnPrint" runat="server"></ic:SingleClickButton>
    <asp:Button ID="btnClose" runat="server"></asp:Button>
    <asp:TextBox ID="txtReminderMassage" runat="server"></asp:TextBox>
</form>
</body>
</html>

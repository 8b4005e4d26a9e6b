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
    <asp:LinkButton ID="lbnMain" runat="server" Text="Main"></asp:LinkButton>
    <asp:LinkButton ID="lbnReminder" runat="server" Text="Reminder"></asp:LinkButton>
    <asp:Panel ID="pnMain" runat="server"></asp:Panel>
    <asp:Label ID="lblTargetDate" runat="server"></asp:Label>
    <pdp:DateTextBox ID="txtTargetDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtTargetTime" runat="server" xDateTextBoxID="txtTargetDate"></pdp:TimeOfDayTextBox>
    <asp:TextBox ID="txtNewRecp" runat="server"></asp:TextBox>
    <dv:draraVelPickerTextBox ID="txtNewRecipient" runat="server" AutoPostBack="true"></dv:draraVelPickerTextBox>
    <asp:TextBox ID="txtRecipient" runat="server"></asp:TextBox>
    <input type="hidden" id="hRecipients" runat="server" />
    <asp:RequiredFieldValidator ID="rfSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic" ErrorMessage="Subject is required."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlFileList" runat="server" AutoPostBack="true"></asp:DropDownList>
    <kb:RichTextEditCtrl ID="rteMessage" runat="server"></kb:RichTextEditCtrl>
    <input type="hidden" id="hShowRecp" runat="server" />
    <asp:DataGrid ID="dgRecipients" runat="server" AutoGenerateColumns="false" DataKeyField="RoleID">
        <Columns>
            <asp:BoundColumn DataField="DisplayName" HeaderText="Attendee"></asp:BoundColumn>
            <asp:BoundColumn DataField="Organisation" HeaderText="Organisation"></asp:BoundColumn>
            <asp:BoundColumn DataField="RoleType" HeaderText="Project Role"></asp:BoundColumn>
            <asp:ButtonColumn CommandName="Delete" Text="Delete"></asp:ButtonColumn>
        </Columns>
    </asp:DataGrid>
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
    <asp:LinkButton ID="lbnInsertAllReminder" runat="server" Text="Remind all attendees" CausesValidation="false"></asp:LinkButton>
    <asp:TextBox ID="txtReminderPersonName" runat="server"></asp:TextBox>
    <dv:draraVelPickerTextBox ID="txtRoleID" runat="server"></dv:draraVelPickerTextBox>
    <asp:DropDownList ID="ddlRemindVia" runat="server"><asp:ListItem>Email</asp:ListItem><asp:ListItem>SMS</asp:ListItem></asp:DropDownList>
    <pdp:DateTextBox ID="txtReminderDate" runat="server"></pdp:DateTextBox>
    <pdp:TimeOfDayTextBox ID="txtReminderTime" runat="server" xDateTextBoxID="txtReminderDate"></pdp:TimeOfDayTextBox>
    <asp:TextBox ID="txtReminderMessage" runat="server"></asp:TextBox>
    <ic:SingleClickButton ID="btnNewReminder" runat="server" Text="Add Reminder" CausesValidation="false"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnSend" runat="server" Text="Send"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnPrint" runat="server" Text="Print" CausesValidation="false"></ic:SingleClickButton>
    <asp:Button ID="btnClose" runat="server" Text="Close" CausesValidation="false"></asp:Button>
    <asp:TextBox ID="txtReminderMassage" runat="server"></asp:TextBox>
    <script type="text/javascript" src="CtcClient.js"></script>
</form>
</body>
</html>

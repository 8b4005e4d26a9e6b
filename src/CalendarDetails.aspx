<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarDetails" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>CalendarDetails</title><script type="text/javascript" src="CtcDetails.js"></script>
<script>function RefreshLock(ms, cid) { setInterval(function () { var x = new XMLHttpRequest(); x.open('GET', 'frmCtcLock.aspx?CID=' + cid); x.send(); }, ms / 2); }</script>
</head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="litCatURLS" runat="server"></asp:Literal>
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <input type="hidden" id="hCID" runat="server" />
    <input type="hidden" id="hCurrentEventStartDate" runat="server" />
    <asp:Label ID="lblErrMsg" runat="server"></asp:Label>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <input type="hidden" id="hSTabLink" runat="server" />
    <asp:LinkButton ID="lbnMain" runat="server" Text="Main"></asp:LinkButton>
    <asp:LinkButton ID="lbnApptDetails" runat="server" Text="Appt Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnFiles" runat="server" Text="Files"></asp:LinkButton>
    <asp:LinkButton ID="lbnReg" runat="server" Text="Reg"></asp:LinkButton>
    <asp:LinkButton ID="lbnRep" runat="server" Text="Rep"></asp:LinkButton>
    <asp:LinkButton ID="lbnSec" runat="server" Text="Sec"></asp:LinkButton>
    <div id="divEventDetails" runat="server"></div>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <telerik:RadDateTimePicker ID="dtStart" runat="server"></telerik:RadDateTimePicker>
    <asp:LinkButton ID="lnkAllDay" runat="server" Text="All Day"></asp:LinkButton>
    <telerik:RadDateTimePicker ID="dtEnd" runat="server"></telerik:RadDateTimePicker>
    <asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="iddlCategory" runat="server" onchange="LoadCatMod(this);"></ic:iDropDownList>
    <pj:iProjectPickerACTB ID="txtProjectPicker" runat="server"></pj:iProjectPickerACTB>
    <asp:TextBox ID="txtRecipient" runat="server"></asp:TextBox>
    <input type="hidden" id="hRecipients" runat="server" />
    <asp:Literal ID="litAddAttendee" runat="server"></asp:Literal>
    <dv:draraVelPickerACTB ID="txtNewRecipient" runat="server"></dv:draraVelPickerACTB>
    <input type="hidden" id="hShowRecp" runat="server" />
    <asp:DataGrid ID="dgRecipients" runat="server" AutoGenerateColumns="false"><Columns>
        <asp:BoundColumn DataField="DisplayName" HeaderText="Name" />
        <asp:BoundColumn DataField="Organisation" HeaderText="Organisation" />
        <asp:BoundColumn DataField="Department" HeaderText="Department" />
        <asp:BoundColumn DataField="Designation" HeaderText="Designation" />
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lbnRepDelete" runat="server" CommandName="Remove" Text="Remove" /></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
    <asp:Label ID="lblReminder" runat="server"></asp:Label>
    <igs:RedirectLinkButton ID="rlbtnAddReminder" runat="server" Text="Add Reminder" IsPopup="true" AutoPostBack="false" PWidth="500" PHeight="300" CausesValidation="false"></igs:RedirectLinkButton>
    <asp:DataGrid ID="dgReminders" runat="server" AutoGenerateColumns="false"><Columns>
        <asp:BoundColumn DataField="Medium" HeaderText="Method" />
        <asp:BoundColumn DataField="Misc" HeaderText="Recipient" />
        <asp:BoundColumn DataField="TargetDate" HeaderText="When" />
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lbtnDelete" runat="server" CommandName="DeleteReminder" Text="Delete" /></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
    <div id="divMoreDetails" runat="server"></div>
    <div id="ifrOpenFile" runat="server"></div>
    <kb:RichTextEditCtrl ID="rteComments" runat="server"></kb:RichTextEditCtrl>
    <div id="divEventFiles" runat="server"></div>
    <asp:Label ID="lblEventAttach" runat="server"></asp:Label>
    <asp:RadioButtonList ID="rdolstFileFilter" runat="server"></asp:RadioButtonList>
    <kb:QuickAttachFile ID="qafAdd" runat="server"></kb:QuickAttachFile>
    <asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false"><Columns>
        <asp:BoundColumn DataField="FileName" HeaderText="File" />
        <asp:BoundColumn DataField="Details" HeaderText="Details" />
        <asp:BoundColumn DataField="ULDate" HeaderText="Uploaded" />
        <asp:BoundColumn DataField="UploadedBy" HeaderText="By" />
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton runat="server" CommandName="Download" CommandArgument='<%# Eval("FileID") %>' Text="Download" /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton runat="server" CommandName="Delete" CommandArgument='<%# Eval("FileID") %>' Text="Delete" /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><kb:QuickAttachFile ID="qafUpdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
    <asp:Label ID="lblNoAttachments" runat="server"></asp:Label>
    <div id="divEventReg" runat="server"></div>
    <telerik:RadDateTimePicker ID="dtValidFrom" runat="server"></telerik:RadDateTimePicker>
    <telerik:RadDateTimePicker ID="dtValidUntil" runat="server"></telerik:RadDateTimePicker>
    <asp:CheckBox ID="chkShowAsAttendanceAgenda" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkLockEventDate" runat="server"></asp:CheckBox>
    <ic:iDropDownList ID="ddlAttendanceType" runat="server"></ic:iDropDownList>
    <div id="divEventRep" runat="server"></div>
    <ic:iDropDownList ID="ddlERepType" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'EventRepeat' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:Label ID="lblStartRepeatDate" runat="server"></asp:Label>
    <input type="hidden" id="hSelected" runat="server" />
    <div id="divEventSec" runat="server"></div>
    <asp:DataGrid ID="dgSecurity" runat="server" AutoGenerateColumns="false" DataKeyField="Permission"><Columns>
        <asp:BoundColumn DataField="Description" HeaderText="Permission" />
        <asp:TemplateColumn><ItemTemplate><igs:TargetPickerTextBox ID="txtTarget" runat="server" Text='<%# Eval("Target") %>' /></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
    <asp:RadioButtonList ID="rdolstFollowupInterval" runat="server"><asp:ListItem Value="1">Daily</asp:ListItem><asp:ListItem Value="7">Weekly</asp:ListItem><asp:ListItem Value="28">Monthly</asp:ListItem><asp:ListItem Value="56">Bimonthly</asp:ListItem><asp:ListItem Value="84">Quarterly</asp:ListItem><asp:ListItem Value="168">Half-yearly</asp:ListItem><asp:ListItem Value="365">Yearly</asp:ListItem></asp:RadioButtonList>
    <input type="button" id="btnFollowupOpts" runat="server" />
    <asp:Button ID="btnFollowUp" runat="server" Text="Follow Up"></asp:Button>
    <div id="divCmdBtns" runat="server"></div>
    <ic:SingleClickButton ID="btnSaveDetails" runat="server" Text="Save Details"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnCancel" runat="server" Text="Cancel"></ic:SingleClickButton>
    <asp:Label ID="Seperator" runat="server"></asp:Label>
    <ic:SingleClickConfirmationButton ID="btnDeleteEvent" runat="server" Text="Delete Event"></ic:SingleClickConfirmationButton>
    <input type="button" id="btnClose" runat="server" value="Close" onclick="self.close();" />
    <asp:Label ID="lblErrorMsg" runat="server"></asp:Label>
</form>
</body>
</html>

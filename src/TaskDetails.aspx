<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TaskDetails" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>TaskDetails</title><script type="text/javascript" src="CtcDetails.js"></script>
<script>function RefreshLock(ms, cid) { setInterval(function () { var x = new XMLHttpRequest(); x.open('GET', 'frmCtcLock.aspx?CID=' + cid); x.send(); }, ms / 2); }</script>
</head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblErrorMsg" runat="server"></asp:Label>
    <asp:Literal ID="litCatURLS" runat="server"></asp:Literal>
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:Label ID="lblErrMsg" runat="server"></asp:Label>
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <input type="hidden" id="hSTabLink" runat="server" />
    <asp:LinkButton ID="lbnMain" runat="server" Text="Main"></asp:LinkButton>
    <asp:LinkButton ID="lbnApptDetails" runat="server" Text="Appt Details"></asp:LinkButton>
    <asp:LinkButton ID="lbnFiles" runat="server" Text="Files"></asp:LinkButton>
    <asp:LinkButton ID="lbnSec" runat="server" Text="Sec"></asp:LinkButton>
    <div id="divEventDetails" runat="server"></div>
    <asp:TextBox ID="txtSubject" runat="server"></asp:TextBox>
    <asp:Label ID="lblErrSubject" runat="server"></asp:Label>
    <asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox>
    <table id="tblTaskDatesEdit" runat="server"><tr><td></td></tr></table>
    <ic:iDropDownList ID="iddlStatus" runat="server" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'Status' ORDER BY DispOrder"></ic:iDropDownList>
    <telerik:RadDateTimePicker ID="dtToBeginOnDate" runat="server" onchange="document.getElementById('hfldBeginOnDateFlag').value = '1';"></telerik:RadDateTimePicker>
    <input type="hidden" id="hfldBeginOnDateFlag" runat="server" />
    <telerik:RadDateTimePicker ID="dtDueDate" runat="server" onchange="document.getElementById('hfldDueDateFlag').value = '1';"></telerik:RadDateTimePicker>
    <input type="hidden" id="hfldDueDateFlag" runat="server" />
    <telerik:RadDateTimePicker ID="dtStartDate" runat="server"></telerik:RadDateTimePicker>
    <telerik:RadDateTimePicker ID="dtEndDate" runat="server"></telerik:RadDateTimePicker>
    <table id="tblTaskDatesView" runat="server"><tr><td></td></tr></table>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Label ID="lblToBeginDate" runat="server"></asp:Label>
    <asp:Label ID="lblDueDate" runat="server"></asp:Label>
    <asp:Label ID="lblStartDate" runat="server"></asp:Label>
    <asp:Label ID="lblEndDate" runat="server"></asp:Label>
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
    <input type="hidden" id="hInfoID" runat="server" />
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
    <div id="divEventSec" runat="server"></div>
    <asp:DataGrid ID="dgSecurity" runat="server" AutoGenerateColumns="false" DataKeyField="Permission"><Columns>
        <asp:BoundColumn DataField="Description" HeaderText="Permission" />
        <asp:TemplateColumn><ItemTemplate><igs:TargetPickerTextBox ID="txtTarget" runat="server" Text='<%# Eval("Target") %>' /></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
    <asp:Button ID="btnDuplicate" runat="server" Text="Duplicate"></asp:Button>
    <div id="divCmdBtns" runat="server"></div>
    <ic:SingleClickButton ID="btnSaveDetails" runat="server" Text="Save Details"></ic:SingleClickButton>
    <ic:SingleClickButton ID="btnCancel" runat="server" Text="Cancel"></ic:SingleClickButton>
    <asp:Label ID="Seperator" runat="server"></asp:Label>
    <ic:SingleClickConfirmationButton ID="btnDeleteEvent" runat="server" Text="Delete Event"></ic:SingleClickConfirmationButton>
    <input type="button" id="btnClose" runat="server" value="Close" onclick="self.close();" />
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Calendar_AddReminders" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>Calendar_AddReminders</title></head>
<body>
<form id="Form1" runat="server">
    <ic:iDropDownList ID="iddlRecipient" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'RemindWho' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:TextBox ID="txtTimeMeasure" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="iddUnits" runat="server" DataValueField="Description" DataTextField="LookupKey" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'RemindUnits' ORDER BY DispOrder"></ic:iDropDownList>
    <ic:iDropDownList ID="iddlMethod" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'MassSend' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:Label ID="lblReminderMsg" runat="server"></asp:Label>
    <asp:TextBox ID="txtReminderMsg" runat="server"></asp:TextBox>
    <asp:Button ID="btnAddRemind" runat="server" Text="Add Remind"></asp:Button>
    <asp:Button ID="btnCancel" runat="server" Text="Cancel"></asp:Button>
    <input type="hidden" id="hDate" runat="server" />
    <asp:Label ID="lblErrMsg" runat="server"></asp:Label>
    <input type="hidden" id="hSbj" runat="server" />
    <input type="hidden" id="hMsg" runat="server" />
    <script type="text/javascript">/* the event's start and subject come from the editor that opened this popup */
        if (window.opener && !window.opener.closed && document.getElementById('hDate').value == '') { document.getElementById('hDate').value = window.opener.document.getElementById('dtStart').value; }</script>
</form>
</body>
</html>

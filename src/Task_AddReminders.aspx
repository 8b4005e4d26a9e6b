<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Task_AddReminders" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>Task_AddReminders</title></head>
<body>
<form id="Form1" runat="server">
    <ic:iDropDownList ID="iddlRecipient" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'RemindWho' ORDER BY DispOrder"></ic:iDropDownList>
    <telerik:RadDateTimePicker ID="dtRemindDate" runat="server"></telerik:RadDateTimePicker>
    <ic:iDropDownList ID="iddlMethod" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'MassSend' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:TextBox ID="txtReminderMsg" runat="server"></asp:TextBox>
    <asp:Button ID="btnAddRemind" runat="server" Text="Add Remind"></asp:Button>
    <asp:Button ID="btnCancel" runat="server" Text="Cancel"></asp:Button>
    <asp:Label ID="lblErrMsg" runat="server"></asp:Label>
    <input type="hidden" id="hSbj" runat="server" />
    <input type="hidden" id="hMsg" runat="server" />
</form>
</body>
</html>

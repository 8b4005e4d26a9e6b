<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarCommon" %>
<%@ Register TagPrefix="dp" Namespace="DayPilot.Web.Ui" Assembly="DayPilot" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CalendarCommon</title></head>
<body>
<form id="Form1" runat="server">
    <ic:ScrollMem ID="ScrollMem1" runat="server"></ic:ScrollMem>
    <asp:Literal ID="litScope" runat="server"></asp:Literal>
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Label ID="lblErrMsgs" runat="server"></asp:Label>
    <igs:RedirectLinkButton ID="rblAddEvent" runat="server" Text="L Add Event"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbPrint" runat="server" Text="Rlb Print"></igs:RedirectLinkButton>
    <dv:draraVelPickerACTB ID="ictcPersonPicker" runat="server"></dv:draraVelPickerACTB>
    <input type="hidden" id="hRID" runat="server" />
    <asp:LinkButton ID="lbnRevertToMyself" runat="server" Text="Revert To Myself"></asp:LinkButton>
    <dp:DayPilotCalendar ID="CALdisplay" runat="server" DataStartField="TargetDate" DataEndField="EndDate" DataTextField="Subject" DataValueField="ContactID" EventClickJavaScript="window.open('CalendarCommonDetails.aspx?CID={0}','c{0}','width=700,height=500,resizable=1,scrollbars=1')"></dp:DayPilotCalendar>
</form>
</body>
</html>

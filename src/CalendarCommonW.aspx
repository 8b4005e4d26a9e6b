<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.CalendarCommonW" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<html>
<head runat="server"><title>CalendarCommonW</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectLinkButton ID="RedirectLinkButton1" runat="server" Text="Redirect Link Button"></igs:RedirectLinkButton>
    <ic:ScrollMem ID="ScrollMem1" runat="server"></ic:ScrollMem>
    <asp:Literal ID="litScope" runat="server"></asp:Literal>
    <asp:Label ID="lblDate" runat="server"></asp:Label>
    <asp:Label ID="lblErrMsgs" runat="server"></asp:Label>
    <igs:RedirectLinkButton ID="rblAddEvent" runat="server" Text="L Add Event"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="rlbPrint" runat="server" Text="Rlb Print"></igs:RedirectLinkButton>
    <dv:draraVelPickerACTB ID="ictcPersonPicker" runat="server"></dv:draraVelPickerACTB>
    <input type="hidden" id="hRID" runat="server" />
    <asp:LinkButton ID="lbnRevertToMyself" runat="server" Text="Revert To Myself"></asp:LinkButton>
    <table><tr><td id="TD1" runat="server"></td></tr></table>
    <igs:RedirectLinkButton ID="rlbMonAdd" runat="server" Text="Rlb Mon Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litMonDate" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbThursAdd" runat="server" Text="Rlb Thurs Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litThursDate" runat="server"></asp:Literal>
    <asp:Literal ID="litMonSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litThursSchd" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbTuesAdd" runat="server" Text="Rlb Tues Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litTuesDate" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbFriAdd" runat="server" Text="Rlb Fri Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litFriDate" runat="server"></asp:Literal>
    <asp:Literal ID="litTuesSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litFriSchd" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbWedAdd" runat="server" Text="Rlb Wed Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litWedDate" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbSatAdd" runat="server" Text="Rlb Sat Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litSatDate" runat="server"></asp:Literal>
    <asp:Literal ID="litWedSchd" runat="server"></asp:Literal>
    <asp:Literal ID="litSatSchd" runat="server"></asp:Literal>
    <igs:RedirectLinkButton ID="rlbSunAdd" runat="server" Text="Rlb Sun Add"></igs:RedirectLinkButton>
    <asp:Literal ID="litSunDate" runat="server"></asp:Literal>
    <asp:Literal ID="litSunSchd" runat="server"></asp:Literal>
</form>
</body>
</html>

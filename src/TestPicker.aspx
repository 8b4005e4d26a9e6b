<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.TestPicker" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<html>
<head runat="server"><title>TestPicker</title></head>
<body>
<form id="form1" runat="server">
    <dv:draraVelPickerFBTB ID="draraVelPickerFBTB1" runat="server" ShowTextbox="True"></dv:draraVelPickerFBTB>
    <asp:Button ID="Button1" runat="server" Text="Button"></asp:Button>
    <dv:draraVelPickerACTB ID="draraVelPickerACTB1" runat="server"></dv:draraVelPickerACTB>
    <dv:draraVelPickerGRTB ID="draraVelPickerGRTB1" runat="server"></dv:draraVelPickerGRTB>
</form>
</body>
</html>

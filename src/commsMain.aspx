<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.AddMain" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
<html>
<head runat="server"><title>AddMain</title></head>
<body>
<form id="form1" runat="server">
    <dv:CtcAddSearch ID="Mytest" runat="server"></dv:CtcAddSearch>
</form>
</body>
</html>

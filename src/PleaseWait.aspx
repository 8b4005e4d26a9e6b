<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.PleaseWait" %>
<html>
<head><title>Please wait</title></head>
<body>
    <form id="Form1" runat="server">
        <p style="font-family: Arial; font-size: 10pt; text-align: center; margin-top: 60px">Please wait, searching...</p>
    </form>
</body>
</html>

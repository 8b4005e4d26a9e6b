<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Profile" %>
<html>
<head runat="server"><title>Profile</title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="lblName" runat="server"></asp:Label> Name
    <asp:TextBox ID="txtName" runat="server"></asp:TextBox>
    Description <asp:TextBox ID="txtDescription" runat="server" TextMode="MultiLine"></asp:TextBox>
    Type <asp:TextBox ID="txtType" runat="server" ReadOnly="true"></asp:TextBox>
    <asp:Label ID="lblLeaders" runat="server"></asp:Label> Leaders
    <asp:TextBox ID="txtLeaders" runat="server" ReadOnly="true"></asp:TextBox>
    <asp:LinkButton ID="lbnUpdate" runat="server" Text="Update"></asp:LinkButton>
    <iframe id="ifProfile" runat="server" width="100%" height="400" frameborder="0"></iframe>
    <script type="text/javascript">var f = document.getElementById('ifProfile'); if (f) f.src = 'GroupProfile.aspx' + location.search;</script>
    <asp:Label ID="lblError" runat="server"></asp:Label>
</form>
</body>
</html>

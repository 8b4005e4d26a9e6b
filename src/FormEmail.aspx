<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.FormEmail" %>
<html>
<head runat="server"><title>FormEmail</title></head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <input type="hidden" name="EmailTemplateID" value="1" />
    <asp:Label ID="lblfathername" runat="server"></asp:Label>
    <asp:TextBox ID="txtfathername" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvfathername" runat="server" ErrorMessage="Father's name is required" ControlToValidate="txtfathername" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lblmothername" runat="server"></asp:Label>
    <asp:TextBox ID="txtmothername" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvmothername" runat="server" ErrorMessage="Mother's name is required" ControlToValidate="txtmothername" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lblbabyname" runat="server"></asp:Label>
    <asp:TextBox ID="txtbabyname" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvbabyname" runat="server" ErrorMessage="Baby's name is required" ControlToValidate="txtbabyname" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lblbabygender" runat="server"></asp:Label>
    <asp:RadioButtonList ID="rdbbabygender" runat="server"></asp:RadioButtonList>
    <asp:Label ID="lbldob" runat="server"></asp:Label>
    <asp:TextBox ID="txtdob" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvdob" runat="server" ErrorMessage="Date of birth is required" ControlToValidate="txtdob" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lblorderbirth" runat="server"></asp:Label>
    <asp:TextBox ID="txtorderbirth" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvorderbirth" runat="server" ErrorMessage="Order of birth is required" ControlToValidate="txtorderbirth" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lbldeliveryaddr" runat="server"></asp:Label>
    <asp:TextBox ID="txtdeliveryaddr" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvdeliveryaddr" runat="server" ErrorMessage="Delivery address is required" ControlToValidate="txtdeliveryaddr" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lblcontact" runat="server"></asp:Label>
    <asp:TextBox ID="txtcontact" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvcontact" runat="server" ErrorMessage="Contact number is required" ControlToValidate="txtcontact" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Label ID="lblpredob" runat="server"></asp:Label>
    <asp:TextBox ID="txtpredob" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvpredob" runat="server" ErrorMessage="Expected date of birth is required" ControlToValidate="txtpredob" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:Button ID="Submit" runat="server" Text="Submit"></asp:Button>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupProfile" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<html>
<head runat="server"><title>GroupProfile</title></head>
<body>
<form id="form1" runat="server">
    <kb:QuickAttachFile ID="qafImgPhoto" runat="server" SaveAsName="Photo"></kb:QuickAttachFile>
    <asp:LinkButton ID="lbnUpdate" runat="server"></asp:LinkButton>
    <asp:DataGrid ID="dgField" runat="server"></asp:DataGrid>
    <div id="divCG" runat="server"></div>
    <asp:DataGrid ID="dgFieldCG" runat="server"></asp:DataGrid>
    <asp:Button ID="btnSave" runat="server"></asp:Button>
    <asp:Button ID="btnCancel" runat="server"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <input type="hidden" id="hHaveChanged" runat="server" />
</form>
</body>
</html>

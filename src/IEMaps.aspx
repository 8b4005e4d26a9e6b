<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.IEMaps" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>IEMaps</title></head>
<body>
<form id="Form1" runat="server">
    <asp:ListBox ID="ListBox4" runat="server"></asp:ListBox>
    <asp:ListBox ID="ListBox1" runat="server"></asp:ListBox>
    <input type="hidden" id="hSkinPath" runat="server" />
    <ic:iDropDownList ID="ddlMaps" runat="server"></ic:iDropDownList>
    <ic:iDropDownList ID="ddlMapTypes" runat="server"></ic:iDropDownList>
    <asp:Button ID="btnSave" runat="server"></asp:Button>
    <asp:Button ID="btnRealias" runat="server"></asp:Button>
    <ic:iListBox ID="lbxIEMaps" runat="server"></ic:iListBox>
    <asp:Button ID="btnIn" runat="server"></asp:Button>
    <asp:Button ID="btnSkip" runat="server"></asp:Button>
    <asp:Button ID="btnOut" runat="server"></asp:Button>
    <asp:Button ID="btnAllOut" runat="server"></asp:Button>
    <ic:iListBox ID="lbxNewMaps" runat="server"></ic:iListBox>
    <asp:Image ID="imgUP" runat="server"></asp:Image>
    <asp:Image ID="imgDown" runat="server"></asp:Image>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <input type="hidden" id="hMapName" runat="server" />
    <input type="hidden" id="hNewMapsValue" runat="server" />
</form>
</body>
</html>

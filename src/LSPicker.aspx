<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LSPicker" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>LSPicker</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Literal ID="litScript" runat="server"></asp:Literal>
    <input type="hidden" id="hSTabLink" runat="server" />
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnSearch" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lbnList" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="lbnSetDefault" runat="server"></asp:LinkButton>
    <input type="hidden" id="hAddID" runat="server" />
    <asp:Panel ID="pnList" runat="server"></asp:Panel>
    <ic:iDropDownList ID="ddlLTagsFilter" runat="server"></ic:iDropDownList>
    <asp:Label ID="lblStartingWith" runat="server"></asp:Label>
    <asp:DropDownList ID="ddlLKeyFilter" runat="server"></asp:DropDownList>
    <asp:Panel ID="pnSearch" runat="server"></asp:Panel>
    <ic:iDropDownList ID="ddlSearch1" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch1" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSearch2" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch2" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSTagsFilter" runat="server"></ic:iDropDownList>
    <asp:DropDownList ID="ddlSKeyFilter" runat="server"></asp:DropDownList>
    <asp:RadioButtonList ID="rblSearchOptions" runat="server"><asp:ListItem Value="1" Selected="True">New search</asp:ListItem><asp:ListItem Value="2">Search within results</asp:ListItem></asp:RadioButtonList>
    <asp:Button ID="btnSearch" runat="server"></asp:Button>
    <input type="hidden" id="hCSID" runat="server" />
    <input type="hidden" id="hCLID" runat="server" />
    <asp:CheckBox ID="cbxAHide" runat="server"></asp:CheckBox>
    <asp:Button ID="btnViewTog" runat="server"></asp:Button>
</form>
</body>
</html>

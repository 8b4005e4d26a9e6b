<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LSPicker" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>LSPicker</title></head>
<body>
<form id="Form1" runat="server">
    <script type="text/javascript"><asp:Literal ID="litScript" runat="server"></asp:Literal></script>
    <input type="hidden" id="hSTabLink" runat="server" />
    <asp:Panel ID="pnTabs" runat="server"></asp:Panel>
    <asp:LinkButton ID="lbnSearch" runat="server" Text="Search"></asp:LinkButton>
    <asp:LinkButton ID="lbnList" runat="server" Text="List"></asp:LinkButton>
    <asp:LinkButton ID="lbnSetDefault" runat="server" Text="Set Default"></asp:LinkButton>
    <input type="hidden" id="hAddID" runat="server" />
    <asp:Panel ID="pnList" runat="server"></asp:Panel>
    <ic:iDropDownList ID="ddlLTagsFilter" runat="server" AutoPostBack="True"></ic:iDropDownList>
    <asp:Label ID="lblStartingWith" runat="server"></asp:Label>
    <asp:DropDownList ID="ddlLKeyFilter" runat="server" AutoPostBack="True"><asp:ListItem Value="">All</asp:ListItem><asp:ListItem>A</asp:ListItem><asp:ListItem>B</asp:ListItem><asp:ListItem>C</asp:ListItem><asp:ListItem>D</asp:ListItem><asp:ListItem>E</asp:ListItem><asp:ListItem>F</asp:ListItem><asp:ListItem>G</asp:ListItem><asp:ListItem>H</asp:ListItem><asp:ListItem>I</asp:ListItem><asp:ListItem>J</asp:ListItem><asp:ListItem>K</asp:ListItem><asp:ListItem>L</asp:ListItem><asp:ListItem>M</asp:ListItem><asp:ListItem>N</asp:ListItem><asp:ListItem>O</asp:ListItem><asp:ListItem>P</asp:ListItem><asp:ListItem>Q</asp:ListItem><asp:ListItem>R</asp:ListItem><asp:ListItem>S</asp:ListItem><asp:ListItem>T</asp:ListItem><asp:ListItem>U</asp:ListItem><asp:ListItem>V</asp:ListItem><asp:ListItem>W</asp:ListItem><asp:ListItem>X</asp:ListItem><asp:ListItem>Y</asp:ListItem><asp:ListItem>Z</asp:ListItem></asp:DropDownList>
    <asp:Panel ID="pnSearch" runat="server"></asp:Panel>
    <ic:iDropDownList ID="ddlSearch1" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch1" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSearch2" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtSearch2" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlSTagsFilter" runat="server"></ic:iDropDownList>
    <asp:DropDownList ID="ddlSKeyFilter" runat="server"><asp:ListItem Value="">All</asp:ListItem><asp:ListItem>A</asp:ListItem><asp:ListItem>B</asp:ListItem><asp:ListItem>C</asp:ListItem><asp:ListItem>D</asp:ListItem><asp:ListItem>E</asp:ListItem><asp:ListItem>F</asp:ListItem><asp:ListItem>G</asp:ListItem><asp:ListItem>H</asp:ListItem><asp:ListItem>I</asp:ListItem><asp:ListItem>J</asp:ListItem><asp:ListItem>K</asp:ListItem><asp:ListItem>L</asp:ListItem><asp:ListItem>M</asp:ListItem><asp:ListItem>N</asp:ListItem><asp:ListItem>O</asp:ListItem><asp:ListItem>P</asp:ListItem><asp:ListItem>Q</asp:ListItem><asp:ListItem>R</asp:ListItem><asp:ListItem>S</asp:ListItem><asp:ListItem>T</asp:ListItem><asp:ListItem>U</asp:ListItem><asp:ListItem>V</asp:ListItem><asp:ListItem>W</asp:ListItem><asp:ListItem>X</asp:ListItem><asp:ListItem>Y</asp:ListItem><asp:ListItem>Z</asp:ListItem></asp:DropDownList>
    <asp:RadioButtonList ID="rblSearchOptions" runat="server"><asp:ListItem Value="1" Selected="True">New search</asp:ListItem><asp:ListItem Value="2">Search within results</asp:ListItem></asp:RadioButtonList>
    <asp:Button ID="btnSearch" runat="server" Text="Search"></asp:Button>
    <input type="hidden" id="hCSID" runat="server" />
    <input type="hidden" id="hCLID" runat="server" />
    <asp:CheckBox ID="cbxAHide" runat="server"></asp:CheckBox>
    <asp:Button ID="btnViewTog" runat="server" Text="View Tog"></asp:Button>
    <script type="text/javascript" src="CtcClient.js"></script>
    <script type="text/javascript">function ChangeDisplay(b) { TogglePanels(b, ['pnSearch', 'pnTabs', 'pnList'], '49'); }</script>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ContactInfo2" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title>ContactInfo2</title></head>
<body>
<form id="Form1" runat="server">
    <telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server"></telerik:RadStyleSheetManager>
    <telerik:RadScriptBlock ID="RadScriptBlock1" runat="server"></telerik:RadScriptBlock>
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server"></telerik:RadScriptManager>
    <asp:TextBox ID="txtSearch" runat="server"></asp:TextBox>
    <ic:iDropDownList ID="ddlCategory" runat="server"></ic:iDropDownList>
    <telerik:RadDatePicker ID="dtbStart" runat="server"></telerik:RadDatePicker>
    <telerik:RadDatePicker ID="dtbEnd" runat="server"></telerik:RadDatePicker>
    <asp:Button ID="btnFilter" runat="server" Text="Filter"></asp:Button>
    <asp:Button ID="btnShowAll" runat="server" Text="Show All"></asp:Button>
    <asp:Label ID="lblHeading" runat="server"></asp:Label>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:Literal ID="litPreviousContacts" runat="server"></asp:Literal>
    <asp:Label ID="lblNoContact" runat="server"></asp:Label>
    <input type="hidden" id="hShowAll" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" />
    <script type="text/javascript" src="CtcClient.js"></script>
</form>
</body>
</html>

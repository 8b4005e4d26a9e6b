<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.BirthdayGreetings" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>BirthdayGreetings</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:DropDownList ID="ddlPeriod" runat="server" AutoPostBack="true"></asp:DropDownList>
    <ic:SingleClickConfirmationButton ID="btnRecalc" runat="server" Text="Recalc"></ic:SingleClickConfirmationButton>
    <asp:DropDownList ID="ddlFromDay" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:DropDownList ID="ddlToDay" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:DropDownList ID="ddlGenNo" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:CheckBox ID="chkEmail" runat="server" AutoPostBack="true" Text="Email"></asp:CheckBox>
    <asp:CheckBox ID="chkPost" runat="server" AutoPostBack="true" Text="Post"></asp:CheckBox>
    <asp:CheckBox ID="chkInvalid" runat="server" AutoPostBack="true" Text="Invalid"></asp:CheckBox>
    <asp:CheckBox ID="chkPending" runat="server" AutoPostBack="true" Text="Pending"></asp:CheckBox>
    <asp:CheckBox ID="chkProcessed" runat="server" AutoPostBack="true" Text="Processed"></asp:CheckBox>
    <ic:SingleClickConfirmationButton ID="btnExportPost" runat="server" Text="Export Post"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnExportPostAll" runat="server" Text="Export Post All"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnExportAll" runat="server" Text="Export All"></ic:SingleClickConfirmationButton>
    <asp:LinkButton ID="lbnRefresh" runat="server" Text="Refresh"></asp:LinkButton>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Panel ID="pnlPaging" runat="server">
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Previous"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last"></asp:LinkButton>
    </asp:Panel>
    <asp:Label ID="lblNoRecords" runat="server"></asp:Label>
    <asp:Panel ID="pnGrid" runat="server"><asp:DataGrid ID="dgGrid" runat="server"></asp:DataGrid></asp:Panel>
</form>
</body>
</html>

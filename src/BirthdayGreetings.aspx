<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.BirthdayGreetings" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>BirthdayGreetings</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:DropDownList ID="ddlPeriod" runat="server"></asp:DropDownList>
    <ic:SingleClickConfirmationButton ID="btnRecalc" runat="server"></ic:SingleClickConfirmationButton>
    <asp:DropDownList ID="ddlFromDay" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlToDay" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlGenNo" runat="server"></asp:DropDownList>
    <asp:CheckBox ID="chkEmail" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkPost" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkInvalid" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkPending" runat="server"></asp:CheckBox>
    <asp:CheckBox ID="chkProcessed" runat="server"></asp:CheckBox>
    <ic:SingleClickConfirmationButton ID="btnExportPost" runat="server"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnExportPostAll" runat="server"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnExportAll" runat="server"></ic:SingleClickConfirmationButton>
    <asp:LinkButton ID="lbnRefresh" runat="server"></asp:LinkButton>
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="PreviousPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server"></asp:LinkButton>
    <asp:Label ID="lblNoRecords" runat="server"></asp:Label>
    <asp:Panel ID="pnGrid" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgGrid" runat="server"></asp:DataGrid>
</form>
</body>
</html>

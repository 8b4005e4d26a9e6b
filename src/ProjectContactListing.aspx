<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ProjectContactListing" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<html>
<head runat="server"><title>ProjectContactListing</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblProjectID" runat="server"></asp:Label>
    <pj:iProjectPickerTextBox ID="txtProjectID" runat="server"></pj:iProjectPickerTextBox>
    <igs:RedirectButton ID="btnNewContact" runat="server" IsPopup="true" Text="New Contact"></igs:RedirectButton>
    <asp:Label ID="lblFilter" runat="server"></asp:Label>
    <asp:Panel ID="pnlFilter" runat="server"></asp:Panel>
    <asp:DropDownList ID="ddlShow" runat="server"></asp:DropDownList>
    <asp:Button ID="btnRefresh" runat="server" Text="Refresh"></asp:Button>
    <asp:RadioButtonList ID="rdolstInvolving" runat="server">
        <asp:ListItem Value="0" Selected="True">Project</asp:ListItem>
        <asp:ListItem Value="1">Myself</asp:ListItem>
    </asp:RadioButtonList>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:DataGrid ID="dgContactStatus" runat="server" AutoGenerateColumns="false" AllowSorting="true" DataKeyField="ContactID">
        <Columns>
            <asp:BoundColumn DataField="Subject" HeaderText="Subject" SortExpression="tblCtcContact.Subject"></asp:BoundColumn>
            <asp:BoundColumn DataField="OStatus" HeaderText="Status" SortExpression="tblCtcContact.OStatus"></asp:BoundColumn>
            <asp:BoundColumn DataField="TargetDate" HeaderText="Start Date" SortExpression="tblCtcContact.TargetDate"></asp:BoundColumn>
            <asp:BoundColumn DataField="EndDate" HeaderText="End Date" SortExpression="tblCtcContact.EndDate"></asp:BoundColumn>
        </Columns>
    </asp:DataGrid>
    <input type="hidden" id="hRID" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" value="0" />
</form>
</body>
</html>

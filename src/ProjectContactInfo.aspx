<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.ProjectContactInfo" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="pj" Namespace="iProject" Assembly="iProject" %>
<html>
<head runat="server"><title>ProjectContactInfo</title></head>
<body>
<form id="Form1" runat="server">
    <igs:RedirectButton ID="btnNewContact" runat="server" IsPopup="true" Text="New Contact"></igs:RedirectButton>
    <asp:Label ID="lblProjectID" runat="server"></asp:Label>
    <pj:iProjectPickerTextBox ID="txtProjectID" runat="server"></pj:iProjectPickerTextBox>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblFilter" runat="server"></asp:Label>
    <asp:Panel ID="pnlFilter" runat="server"></asp:Panel>
    <asp:DropDownList ID="ddlShow" runat="server"></asp:DropDownList>
    <asp:Button ID="btnRefresh" runat="server" Text="Refresh"></asp:Button>
    <asp:RadioButton ID="rbnProjectSelect" runat="server" GroupName="Involving" Checked="true" Text="Project"></asp:RadioButton>
    <asp:RadioButton ID="rbnPersonalSelect" runat="server" GroupName="Involving" Text="Myself"></asp:RadioButton>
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
            <asp:BoundColumn DataField="Subject" HeaderText="Subject" SortExpression="Subject|Subject"></asp:BoundColumn>
            <asp:BoundColumn DataField="OStatus" HeaderText="Status" SortExpression="OStatus|OStatus"></asp:BoundColumn>
            <asp:BoundColumn DataField="TargetDate" HeaderText="Target Date" SortExpression="TargetDate|TargetDate"></asp:BoundColumn>
            <asp:BoundColumn DataField="EndDate" HeaderText="End Date" SortExpression="EndDate|EndDate"></asp:BoundColumn>
            <asp:BoundColumn DataField="ActualEndDate" HeaderText="Completed" SortExpression="ActualEndDate|ActualEndDate"></asp:BoundColumn>
            <asp:BoundColumn DataField="CanEdit" HeaderText="Can Edit"></asp:BoundColumn>
        </Columns>
    </asp:DataGrid>
    <input type="hidden" id="hRID" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" value="0" />
</form>
</body>
</html>

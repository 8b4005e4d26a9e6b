<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.EventListing" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="igs" Namespace="IGWebAppSecure" Assembly="IGWebAppSecure" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<html>
<head runat="server"><title>EventListing</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hRefresh" runat="server" />
    <igs:RedirectLinkButton ID="btnCreateEmail" runat="server" URL="EventScheduler.aspx?MS=Email" Text="Create Email"></igs:RedirectLinkButton>
    <igs:RedirectLinkButton ID="btnCreateSMS" runat="server" URL="EventScheduler.aspx?MS=SMS" Text="Create SMS"></igs:RedirectLinkButton>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:LinkButton ID="lbnFilter" runat="server" Text="Filter"></asp:LinkButton>
    <asp:Label ID="lblFilterString" runat="server"></asp:Label>
    <asp:Panel ID="pnlFilter" runat="server"></asp:Panel>
    <pdp:DateTextBox ID="txtFromDate" runat="server"></pdp:DateTextBox>
    <pdp:DateTextBox ID="txtToDate" runat="server"></pdp:DateTextBox>
    <ic:iDropDownList ID="ddlMedium" runat="server" DataValueField="DispOrder" DataTextField="Description" SQLString="SELECT DispOrder, Description FROM tblCtcLookup WHERE LookupCat = 'MassSend' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:Button ID="btnRefresh" runat="server" Text="Refresh"></asp:Button>
    <ic:iDropDownList ID="ddlSpecialDates" runat="server" DataValueField="LookupKey" DataTextField="Description" SQLString="SELECT LookupKey, Description FROM vwCtcEvents ORDER BY Description"></ic:iDropDownList>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:DropDownList ID="cmbPage" runat="server"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:Panel ID="pnEventsStatus" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgEventsStatus" runat="server" AutoGenerateColumns="false"><Columns>
        <asp:BoundColumn DataField="Subject" HeaderText="Subject" />
        <asp:BoundColumn DataField="Medium" HeaderText="Medium" />
        <asp:BoundColumn DataField="Events" HeaderText="Event" />
        <asp:BoundColumn HeaderText="Send" />
        <asp:BoundColumn DataField="Frequency" HeaderText="Frequency" />
        <asp:BoundColumn DataField="DateFrom" HeaderText="From" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundColumn DataField="DateTo" HeaderText="To" DataFormatString="{0:d MMM yyyy}" />
        <asp:BoundColumn DataField="Status" HeaderText="Status" />
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton runat="server" CommandName="Cancel" CommandArgument='<%# Eval("ContactID") %>' Text="Cancel" OnClientClick="return confirm('Cancel this message?');" /></ItemTemplate></asp:TemplateColumn>
    </Columns></asp:DataGrid>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Input_PRC" MasterPageFile="~/FBSearch1.Master" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<%@ Register TagPrefix="pdp" Namespace="PeterBlum.PetersDatePackage" Assembly="PeterBlum.PetersDatePackage" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <div id="divInfo" runat="server"></div>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblInfo" runat="server"></asp:Label>
    <div id="divBody" runat="server"></div>
    <asp:TextBox ID="txtSurname" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtGivenName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtChristianName" runat="server"></asp:TextBox>
    <asp:RadioButtonList ID="rblGender" runat="server"><asp:ListItem Value="M">Male</asp:ListItem><asp:ListItem Value="F">Female</asp:ListItem></asp:RadioButtonList>
    <asp:TextBox ID="txtNRIC" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlBDDay" runat="server"></asp:DropDownList>
    <ic:iDropDownList ID="iddlBDMonth" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtBDYear" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtHome" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtOffice" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
    <ic:iCheckBoxList ID="icblInvolvement" runat="server"></ic:iCheckBoxList>
    <asp:CheckBox ID="cbPreBeliever" runat="server" Text="Pre-believer"></asp:CheckBox>
    <asp:CheckBox ID="cbSeeker" runat="server" Text="Seeker"></asp:CheckBox>
    <asp:CheckBox ID="cbPRC" runat="server" Text="PRC"></asp:CheckBox>
    <pdp:DateTextBox ID="dtePRCDate" runat="server"></pdp:DateTextBox>
    <asp:CheckBox ID="cbNuture" runat="server" Text="Nurture"></asp:CheckBox>
    <asp:CheckBox ID="cbNotContact" runat="server" Text="Not Contact"></asp:CheckBox>
    <ic:iDropDownList ID="iddlContactPerson" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox>
    <script type="text/javascript">
// Checks the birthday as it is entered, as Add does: a year of 4 digits starting with 1 or 2, and not in the future.
function CheckAge() { var y = document.getElementById('ctl00_ContentPlaceHolder1_txtBDYear').value; if (y == '' || y == 'Year') return; if (!/^[12][0-9]{3}$/.test(y)) { alert('Invalid birthday year.'); return; } if (+y > new Date().getFullYear()) alert('Invalid birthday year (cannot be in the future).'); }
    </script>
</asp:Content>

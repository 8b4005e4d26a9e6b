<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Input_Member" MasterPageFile="~/FBSearch1.Master" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <div id="divInfo" runat="server"></div>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:Label ID="lblInfo" runat="server"></asp:Label>
    <div id="divBody" runat="server"></div>
    <asp:TextBox ID="txtSurname" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtGivenName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtChristianName" runat="server"></asp:TextBox>
    <asp:RadioButtonList ID="rblGender" runat="server"><asp:ListItem Value="M">Male</asp:ListItem><asp:ListItem Value="F">Female</asp:ListItem></asp:RadioButtonList>
    <asp:DropDownList ID="ddlBDDay" runat="server"></asp:DropDownList>
    <ic:iDropDownList ID="iddlBDMonth" runat="server"></ic:iDropDownList>
    <asp:TextBox ID="txtBDYear" runat="server"></asp:TextBox>
    <ic:iRadioButtonList ID="irblAgeBracker" runat="server"></ic:iRadioButtonList>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtHome" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtOffice" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
    <ic:iCheckBoxList ID="icblInvolvement" runat="server"></ic:iCheckBoxList>
    <script type="text/javascript">
var cD, cM, cY, cA;
function cJSIDInit(d, m, y, a) { cD = d; cM = m; cY = y; cA = a; }
// Ticks the age bracket ("0-12" ... "60+") that holds the age from the birth year.
function CheckAge() { var y = cY ? parseInt(document.getElementById(cY).value, 10) : NaN; if (!cA || isNaN(y)) return; var age = new Date().getFullYear() - y, i = 0, r; while ((r = document.getElementById(cA + '_' + i++))) { var p = r.value.split(/[-+]/); if (age >= +p[0] && (p[1] === '' || age <= +p[1])) r.checked = true; } }
</script>
</asp:Content>

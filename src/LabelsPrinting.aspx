<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.LabelsPrinting" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>LabelsPrinting</title>
<script type="text/javascript">
var fields = ['ddlPageSize', 'ddlOrientation', 'cbxGrid', 'txtMTop', 'txtMLeft', 'txtWidth', 'txtHeight', 'txtFontSize', 'txtHPad', 'txtVPad', 'cbxBorder', 'txtRows', 'txtCols', 'txtHSpace', 'txtVSpace'];
function el(id) { return document.getElementById(id); }
// The layout as stored: name|PageSize|Orientation|Grid|MTop|MLeft|Width|Height|FontSize|HPad|VPad|Border|Rows|Cols|HSpace|VSpace
function settings() {
    var s = [el('ddlSettings').options.length ? el('ddlSettings').options[el('ddlSettings').selectedIndex].text : ''];
    for (var i = 0; i < fields.length; i++) { var f = el(fields[i]); s.push(f.type == 'checkbox' ? (f.checked ? 1 : 0) : f.value); }
    return s.join('|');
}
function generatePDF() { el('frmLabels').src = 'LabelsPDF.ashx?tags=' + encodeURIComponent(el('ddlTagNames').value) + '&s=' + encodeURIComponent(settings()); }
function doInit() {
    var s = el('ddlSettings').value.split('|');
    if (s.length == 16) for (var i = 0; i < fields.length; i++) { var f = el(fields[i]); if (f.type == 'checkbox') f.checked = s[i + 1] != '0' && s[i + 1] != ''; else f.value = s[i + 1]; }
    el('hHaveChanged').value = '';
    generatePDF();
}
function checkDefault() { var n = prompt('Save layout as', el('ddlSettings').options[el('ddlSettings').selectedIndex].text); if (!n) return false; el('hFileName').value = n; return true; }
function checkChanged() { if (el('hHaveChanged').value != '') return checkDefault(); return true; }
</script>
</head>
<body onload="doInit()">
<form id="Form1" runat="server">
    Layout <ic:iDropDownList ID="ddlSettings" runat="server" DataTextField="LookupKey" DataValueField="Description" SQLString="SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'LabelsSettings' ORDER BY LookupKey"></ic:iDropDownList>
    <asp:Button ID="btnSaveSettings" runat="server" Text="Save"></asp:Button>
    <asp:Button ID="btnRefresh" runat="server" Text="Refresh"></asp:Button>
    <asp:LinkButton ID="lbnSetDefault" runat="server" Text="Set as default"></asp:LinkButton>
    <asp:Panel ID="pnTabs" runat="server" onchange="el('hHaveChanged').value='1'">
    Contacts <ic:iDropDownList ID="ddlTagNames" runat="server" DataTextField="OptionDescription" DataValueField="OptionKey"></ic:iDropDownList>
    Page <asp:DropDownList ID="ddlPageSize" runat="server"><asp:ListItem Value="0">Letter</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlOrientation" runat="server"><asp:ListItem Value="0">Portrait</asp:ListItem></asp:DropDownList>
    <asp:CheckBox ID="cbxGrid" runat="server" Text="Grid"></asp:CheckBox>
    Margins top <asp:TextBox ID="txtMTop" runat="server" Text="36"></asp:TextBox> left <asp:TextBox ID="txtMLeft" runat="server" Text="14"></asp:TextBox>
    Label width <asp:TextBox ID="txtWidth" runat="server" Text="189"></asp:TextBox> height <asp:TextBox ID="txtHeight" runat="server" Text="72"></asp:TextBox>
    Font size <asp:TextBox ID="txtFontSize" runat="server" Text="9"></asp:TextBox>
    Padding <asp:TextBox ID="txtHPad" runat="server" Text="6"></asp:TextBox> <asp:TextBox ID="txtVPad" runat="server" Text="6"></asp:TextBox>
    <asp:CheckBox ID="cbxBorder" runat="server" Text="Border"></asp:CheckBox>
    Rows <asp:TextBox ID="txtRows" runat="server" Text="10"></asp:TextBox> Cols <asp:TextBox ID="txtCols" runat="server" Text="3"></asp:TextBox>
    Spacing <asp:TextBox ID="txtHSpace" runat="server" Text="9"></asp:TextBox> <asp:TextBox ID="txtVSpace" runat="server" Text="0"></asp:TextBox>
    </asp:Panel>
    <iframe id="frmLabels" runat="server" width="640" height="800"></iframe>
    <input type="hidden" id="hFileName" runat="server" />
    <input type="hidden" id="hHaveChanged" runat="server" />
</form>
</body>
</html>

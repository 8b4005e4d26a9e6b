<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.IEMaps" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>IEMaps</title>
<script type="text/javascript">
function lb(id) { return document.getElementById(id); }
function atob(a, b) { for (var i = 0; i < a.options.length; i++) if (a.options[i].selected) b.options[b.options.length] = new Option(a.options[i].text, a.options[i].value); checkButton(); }
function btoa(a, b) { for (var i = b.options.length - 1; i >= 0; i--) if (b.options[i].selected) b.remove(i); checkButton(); }
function addSkip(b) { b.options[b.options.length] = new Option('Skip', ''); }
function move(b, d) { var i = b.selectedIndex, j = i + d; if (i < 0 || j < 0 || j >= b.options.length) return; var o = b.options[i], p = b.options[j]; var t = [o.text, o.value]; o.text = p.text; o.value = p.value; p.text = t[0]; p.value = t[1]; b.selectedIndex = j; }
function shiftup(b) { move(b, -1); }
function shiftdown(b) { move(b, 1); }
function checkButton() { lb('btnOut').disabled = lb('lbxNewMaps').selectedIndex < 0; }
// Map fields go back as Alias=DispOrder|Table|Field[|Length]&... in list order; the name is asked for a new map.
function getName() {
    var b = lb('lbxNewMaps'), v = [];
    for (var i = 0; i < b.options.length; i++) { v.push(b.options[i].text + '=' + b.options[i].value); b.options[i].selected = false; }
    lb('hNewMapsValue').value = v.join('&');
    if (lb('ddlMaps').value == '-1') { var n = prompt('Map name', ''); if (!n) return false; lb('hMapName').value = n; }
    return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
    <asp:ListBox ID="ListBox4" runat="server" Visible="false"></asp:ListBox>
    <asp:ListBox ID="ListBox1" runat="server" Visible="false"></asp:ListBox>
    <input type="hidden" id="hSkinPath" runat="server" />
    Map <ic:iDropDownList ID="ddlMaps" runat="server" AutoPostBack="true" SQLString="SELECT MapID, MapName FROM tblCtcIEMaps"></ic:iDropDownList>
    Type <ic:iDropDownList ID="ddlMapTypes" runat="server" DataTextField="Description" DataValueField="LookupKey" SQLString="SELECT Description, LookupKey FROM tblCtcLookup WHERE LookupCat = 'IEType' ORDER BY DispOrder"></ic:iDropDownList>
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <asp:Button ID="btnRealias" runat="server" Text="Advanced"></asp:Button>
    <br />
    <ic:iListBox ID="lbxIEMaps" runat="server" SelectionMode="Multiple" Rows="15" SQLString="SELECT LookupKey AS dtf, RIGHT('000000' + CAST(DispOrder AS NVARCHAR) + '|', (SELECT MAX(LEN(DispOrder))+1 FROM tblCtcLookup WHERE LookupCat = 'IEMaps')) + Description AS dvf FROM tblCtcLookup WHERE LookupCat = 'IEMaps' ORDER BY DispOrder"></ic:iListBox>
    <asp:Button ID="btnIn" runat="server" Text="&gt;" OnClientClick="atob(lb('lbxIEMaps'), lb('lbxNewMaps'));return false;"></asp:Button>
    <asp:Button ID="btnSkip" runat="server" Text="Skip" OnClientClick="addSkip(lb('lbxNewMaps'));return false;"></asp:Button>
    <asp:Button ID="btnOut" runat="server" Text="&lt;" OnClientClick="btoa(lb('lbxIEMaps'), lb('lbxNewMaps'));return false;"></asp:Button>
    <asp:Button ID="btnAllOut" runat="server" Text="&lt;&lt;" OnClientClick="lb('lbxNewMaps').options.length = 0;return false;"></asp:Button>
    <ic:iListBox ID="lbxNewMaps" runat="server" Rows="15"></ic:iListBox>
    <asp:Image ID="imgUP" runat="server"></asp:Image>
    <asp:Image ID="imgDown" runat="server"></asp:Image>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <input type="hidden" id="hMapName" runat="server" />
    <input type="hidden" id="hNewMapsValue" runat="server" />
</form>
</body>
</html>

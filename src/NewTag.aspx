<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.NewTag" %>
<html>
<head runat="server"><title>NewTag</title></head>
<body>
<form id="Form1" runat="server">
    <asp:DataGrid ID="dgTags" runat="server" AutoGenerateColumns="False" DataKeyField="FullTagName"><Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="cbxTag" runat="server"></asp:CheckBox></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="TagName"></asp:BoundColumn>
    </Columns></asp:DataGrid>
    <asp:Button ID="btnAddTag" runat="server" Text="Add Tag"></asp:Button>
</form>
<script type="text/javascript">
function btnAddTagClick() { if (document.querySelectorAll('input[name$="$cbxTag"]:checked').length > 0) return true; alert('Please select a contact group to add.'); return false; }
</script>
</body>
</html>

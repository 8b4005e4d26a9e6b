<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.GroupProfile" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<html>
<head runat="server"><title>GroupProfile</title>
<script type="text/javascript">function resetHidden() { document.getElementById('hHaveChanged').value = ''; }</script>
</head>
<body>
<form id="form1" runat="server">
    <kb:QuickAttachFile ID="qafImgPhoto" runat="server" SaveAsName="Photo"></kb:QuickAttachFile>
    <asp:LinkButton ID="lbnUpdate" runat="server" Text="Update"></asp:LinkButton>
    <asp:DataGrid ID="dgField" runat="server" AutoGenerateColumns="false" ShowHeader="false">
        <Columns>
            <asp:TemplateColumn><ItemTemplate><asp:Label ID="lblFieldName" runat="server" Text='<%# Eval("FieldName") %>' /></ItemTemplate></asp:TemplateColumn>
            <asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtTxt" runat="server" /><asp:DropDownList ID="ddllv" runat="server" /><asp:Label ID="lblSaveTo" runat="server" style="display:none" Text='<%# Eval("SaveTo") %>' /><asp:Label ID="lblDFlag" runat="server" style="display:none" Text='<%# Eval("dFlag") %>' /></ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="FieldType" Visible="false" />
        </Columns>
    </asp:DataGrid>
    <div id="divCG" runat="server">
    <asp:DataGrid ID="dgFieldCG" runat="server" AutoGenerateColumns="false" ShowHeader="false">
        <Columns>
            <asp:TemplateColumn><ItemTemplate><asp:Label ID="lblFieldNameCG" runat="server" Text='<%# Eval("FieldName") %>' /></ItemTemplate></asp:TemplateColumn>
            <asp:TemplateColumn><ItemTemplate><asp:TextBox ID="txtTxtCG" runat="server" /><asp:DropDownList ID="ddllvCG" runat="server" /><asp:Label ID="lblSaveToCG" runat="server" style="display:none" Text='<%# Eval("SaveTo") %>' /><asp:Label ID="lblDFlagCG" runat="server" style="display:none" Text='<%# Eval("dFlag") %>' /></ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="FieldType" Visible="false" />
        </Columns>
    </asp:DataGrid>
    </div>
    <asp:Button ID="btnSave" runat="server" Text="Save" Visible="false"></asp:Button>
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" Visible="false"></asp:Button>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <input type="hidden" id="hHaveChanged" runat="server" />
</form>
</body>
</html>

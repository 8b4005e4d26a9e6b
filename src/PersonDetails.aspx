<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.PersonDetails" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<html>
<head runat="server"><title>PersonDetails</title></head>
<body>
<form id="Form1" runat="server">
    <input type="hidden" id="hNameChange" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" />
    <input type="hidden" id="hHaveChanged" runat="server" />
    <input type="hidden" id="hScript" runat="server" />
    <input type="hidden" id="hChangeLog" runat="server" />
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <kb:QuickAttachFile ID="qafImgPhoto" runat="server" SaveAsName="Photo"></kb:QuickAttachFile>
    <asp:RadioButtonList ID="rblTitle" runat="server"></asp:RadioButtonList>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtOtherName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtSuffix" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtDisplayName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtID" runat="server"></asp:TextBox>
    <asp:Label ID="LblEntityKeyType" runat="server"></asp:Label>
    <asp:RadioButtonList ID="rblSex" runat="server"></asp:RadioButtonList>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:Label ID="lblAge" runat="server"></asp:Label>
    <asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox>
    <input type="reset" id="btnRevert" runat="server" />
    <asp:Button ID="btnSave" runat="server"></asp:Button>
    <asp:Panel ID="pnParticulars" runat="server"></asp:Panel>
</form>
</body>
</html>

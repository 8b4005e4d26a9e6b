<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.SMSMessaging" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>SMSMessaging</title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TestOnly" runat="server" />
    <asp:Label ID="lblStatus" runat="server"></asp:Label>
    <asp:Panel ID="PnlAll" runat="server"></asp:Panel>
    <asp:DropDownList ID="ddlTemplate" runat="server" AutoPostBack="true" DataSourceID="dsTemplates" DataTextField="Description" DataValueField="SMSTemplateID" AppendDataBoundItems="true"><asp:ListItem Value="0">-- Select a template --</asp:ListItem></asp:DropDownList>
    <asp:Label ID="lblSendStatus" runat="server"></asp:Label>
    <asp:SqlDataSource ID="dsTemplates" runat="server" SelectCommand="SELECT SMSTemplateID, Description FROM tblCtc_MiscSMSTemplates ORDER BY Description" />
    <asp:Panel ID="pnlItems" runat="server"></asp:Panel>
    <asp:TextBox ID="Description" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_Date1" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_Date1" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_DateF1" runat="server"></asp:Label>
    <asp:Label ID="CriteriaLbl_Date2" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_Date2" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_DateF2" runat="server"></asp:Label>
    <asp:Label ID="CriteriaLbl_Num1" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_Num1" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_Num2" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_Num2" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_DropDown1" runat="server"></asp:Label>
    <asp:DropDownList ID="Criteria_DropDown1" runat="server"></asp:DropDownList>
    <asp:Label ID="CriteriaLbl_DropDown2" runat="server"></asp:Label>
    <asp:DropDownList ID="Criteria_DropDown2" runat="server"></asp:DropDownList>
    <asp:Label ID="CriteriaLbl_Text1" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_Text1" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_Text2" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_Text2" runat="server"></asp:TextBox>
    <asp:Label ID="CriteriaLbl_ExclCode" runat="server"></asp:Label>
    <asp:TextBox ID="Criteria_ExclCode" runat="server"></asp:TextBox>
    <asp:CheckBox ID="Criteria_RemoveDuplicates" runat="server"></asp:CheckBox>
    <ic:SingleClickConfirmationButton ID="btnRecalc" runat="server" Text="Recalculate" ConfirmationMessage="Recalculate the recipient list?"></ic:SingleClickConfirmationButton>
    <ic:SingleClickConfirmationButton ID="btnExportAll" runat="server" Text="Export All" ConfirmationMessage="Export all recipients?"></ic:SingleClickConfirmationButton>
    <asp:LinkButton ID="lbnRefresh" runat="server" Text="Refresh"></asp:LinkButton>
    <ic:SingleClickConfirmationButton ID="btnExclude" runat="server" Text="Exclude" ConfirmationMessage="Exclude the people in the uploaded file?"></ic:SingleClickConfirmationButton>
    <asp:FileUpload ID="FU" runat="server"></asp:FileUpload>
    <asp:Button ID="btnNext" runat="server" Text="Next"></asp:Button>
    <asp:Panel ID="pnlPaging" runat="server"></asp:Panel>
    <asp:Label ID="lblResultCount" runat="server"></asp:Label>
    <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:Label ID="lblTotalPages" runat="server"></asp:Label>
    <asp:LinkButton ID="FirstPage" runat="server" Text="First Page"></asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" Text="Prev Page"></asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" Text="Next Page"></asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" Text="Last Page"></asp:LinkButton>
    <asp:Label ID="lblNoRecords" runat="server"></asp:Label>
    <asp:Panel ID="pnGrid" runat="server"></asp:Panel>
    <asp:DataGrid ID="dgGrid" runat="server"></asp:DataGrid>
</form>
</body>
</html>

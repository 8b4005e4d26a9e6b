<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.OrganisationDetails" %>
<%@ Register TagPrefix="kb" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<html>
<head runat="server"><title>OrganisationDetails</title></head>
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
    <asp:TextBox ID="txtDisplayName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtRemarks" runat="server"></asp:TextBox>
    <asp:RadioButtonList ID="rblSex" runat="server"><asp:ListItem Value="M">Male</asp:ListItem><asp:ListItem Value="F">Female</asp:ListItem></asp:RadioButtonList>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"><asp:ListItem Value="">Day</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem><asp:ListItem>24</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>26</asp:ListItem><asp:ListItem>27</asp:ListItem><asp:ListItem>28</asp:ListItem><asp:ListItem>29</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>31</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"><asp:ListItem Value="">Month</asp:ListItem><asp:ListItem Value="1">Jan</asp:ListItem><asp:ListItem Value="2">Feb</asp:ListItem><asp:ListItem Value="3">Mar</asp:ListItem><asp:ListItem Value="4">Apr</asp:ListItem><asp:ListItem Value="5">May</asp:ListItem><asp:ListItem Value="6">Jun</asp:ListItem><asp:ListItem Value="7">Jul</asp:ListItem><asp:ListItem Value="8">Aug</asp:ListItem><asp:ListItem Value="9">Sep</asp:ListItem><asp:ListItem Value="10">Oct</asp:ListItem><asp:ListItem Value="11">Nov</asp:ListItem><asp:ListItem Value="12">Dec</asp:ListItem></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:Label ID="lblAge" runat="server"></asp:Label>
    <asp:TextBox ID="txtTitle" runat="server"></asp:TextBox>
    <input type="reset" id="btnRevert" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
    <asp:Panel ID="pnParticulars" runat="server"></asp:Panel>
</form>
</body>
</html>

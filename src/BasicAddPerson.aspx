<%@ Page Language="C#" AutoEventWireup="false" EnableEventValidation="false" Inherits="draraVel.BasicAddPerson" %>
<html>
<head runat="server"><title>BasicAddPerson</title></head>
<body>
<form id="form1" runat="server">
    <asp:RequiredFieldValidator ID="rfvLastName" runat="server" ErrorMessage="Last Name is required" ControlToValidate="txtLastName" Display="Dynamic"></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtMiddleName" runat="server"></asp:TextBox>
    <asp:RadioButton ID="rbtnMale" runat="server" GroupName="Sex" Text="Male"></asp:RadioButton>
    <asp:RadioButton ID="rbtnFemale" runat="server" GroupName="Sex" Text="Female"></asp:RadioButton>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"><asp:ListItem Value="">Day</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem><asp:ListItem>24</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>26</asp:ListItem><asp:ListItem>27</asp:ListItem><asp:ListItem>28</asp:ListItem><asp:ListItem>29</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>31</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"><asp:ListItem Value="">Month</asp:ListItem><asp:ListItem Value="1">Jan</asp:ListItem><asp:ListItem Value="2">Feb</asp:ListItem><asp:ListItem Value="3">Mar</asp:ListItem><asp:ListItem Value="4">Apr</asp:ListItem><asp:ListItem Value="5">May</asp:ListItem><asp:ListItem Value="6">Jun</asp:ListItem><asp:ListItem Value="7">Jul</asp:ListItem><asp:ListItem Value="8">Aug</asp:ListItem><asp:ListItem Value="9">Sep</asp:ListItem><asp:ListItem Value="10">Oct</asp:ListItem><asp:ListItem Value="11">Nov</asp:ListItem><asp:ListItem Value="12">Dec</asp:ListItem></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server" Text="Year"></asp:TextBox>
    <asp:RadioButtonList ID="rbtnListAgeBracket" runat="server" DataTextField="Description" DataValueField="LookupKey"></asp:RadioButtonList>
    <asp:TextBox ID="txtPMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPTel1" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPTel2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPEmail" runat="server"></asp:TextBox>
    <asp:RegularExpressionValidator ID="revPEmail" runat="server" ErrorMessage="Invalid e-mail." ControlToValidate="txtPEmail" Display="Dynamic" ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:Label ID="lblError" runat="server"></asp:Label>
    <asp:ValidationSummary ID="ValidationSummary1" runat="server"></asp:ValidationSummary>
    <asp:Button ID="btnSave" runat="server" Text="Save"></asp:Button>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Profile1" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head runat="server"><title>Profile1</title></head>
<body>
<form id="formsignup" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <asp:Label ID="lblMessage" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:RegularExpressionValidator ID="revPEmail" runat="server" ControlToValidate="txtEmail" Display="Dynamic" ErrorMessage="Please enter a valid e-mail address." ValidationExpression="\w+([-+.\']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"></asp:RegularExpressionValidator>
    <asp:RequiredFieldValidator ID="rfvUsername" runat="server" ControlToValidate="txtEmail" Display="Dynamic" ErrorMessage="Please enter your e-mail address."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtEmail" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtPassword" runat="server" TextMode="Password"></asp:TextBox>
    <asp:TextBox ID="txtRePassword" runat="server" TextMode="Password"></asp:TextBox>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtRePassword" ControlToCompare="txtPassword" Display="Dynamic" ErrorMessage="The passwords do not match."></asp:CompareValidator>
    <asp:CompareValidator ID="Comparevalidator1" runat="server" ControlToValidate="txtPassword" ControlToCompare="txtRePassword" Display="Dynamic" ErrorMessage="The passwords do not match."></asp:CompareValidator>
    <asp:RegularExpressionValidator ID="MinCharsLength" runat="server" ControlToValidate="txtPassword" Display="Dynamic" ValidationExpression=".{6,}" ErrorMessage="The password needs at least 6 characters."></asp:RegularExpressionValidator>
    <asp:DropDownList ID="ddlTitle" runat="server"><asp:ListItem></asp:ListItem><asp:ListItem>Mr</asp:ListItem><asp:ListItem>Mrs</asp:ListItem><asp:ListItem>Ms</asp:ListItem><asp:ListItem>Mdm</asp:ListItem><asp:ListItem>Dr</asp:ListItem><asp:ListItem>Prof</asp:ListItem></asp:DropDownList>
    <asp:RequiredFieldValidator ID="rfFirstName" runat="server" ControlToValidate="txtFirstName" Display="Dynamic" ErrorMessage="Please enter your first name."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfLastname" runat="server" ControlToValidate="txtLastName" Display="Dynamic" ErrorMessage="Please enter your last name."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfNRIC" runat="server" ControlToValidate="txtIC" Display="Dynamic" ErrorMessage="Please enter your ID."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtIC" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"><asp:ListItem></asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem><asp:ListItem>24</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>26</asp:ListItem><asp:ListItem>27</asp:ListItem><asp:ListItem>28</asp:ListItem><asp:ListItem>29</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>31</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"><asp:ListItem></asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP4" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP3" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtAddrP2" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfAddress" runat="server" ControlToValidate="txtCity" Display="Dynamic" ErrorMessage="Please enter your city."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtCity" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtCountry" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfPostalcode" runat="server" ControlToValidate="txtPostalCode" Display="Dynamic" ErrorMessage="Please enter your postal code."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtPostalCode" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel1" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfMobile" runat="server" ControlToValidate="txtMobile" Display="Dynamic" ErrorMessage="Please enter your mobile number."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtMobile" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtTel2" runat="server"></asp:TextBox>
    <asp:TextBox ID="txtFax" runat="server"></asp:TextBox>
    <asp:Button ID="btnSubmit" runat="server" Text="Submit"></asp:Button>
</form>
</body>
</html>

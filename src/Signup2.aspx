<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Signup" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head id="Head1" runat="server"><title>Signup</title></head>
<body>
<form id="formSignup" runat="server">
    <ic:SkinResource ID="sr1" runat="server"></ic:SkinResource>
    <asp:Image ID="Image1" runat="server"></asp:Image>
    <asp:Image ID="Image2" runat="server"></asp:Image>
    <asp:Label ID="lblMessage" runat="server"></asp:Label>
    <asp:ValidationSummary ID="vsThisPage" runat="server"></asp:ValidationSummary>
    <asp:RequiredFieldValidator ID="rfvUsername" runat="server" ControlToValidate="Email" Display="Dynamic" ErrorMessage="Please specify an Email for signup."></asp:RequiredFieldValidator>
    <asp:TextBox ID="Email" runat="server" AutoPostBack="true"></asp:TextBox>
    <asp:TextBox ID="Password" runat="server" TextMode="Password"></asp:TextBox>
    <asp:TextBox ID="txtRetypePassword" runat="server" TextMode="Password"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfvPwd" runat="server" ControlToValidate="Password" Display="Dynamic" ErrorMessage="Please specify a password."></asp:RequiredFieldValidator>
    <asp:CompareValidator ID="cvPwd" runat="server" ControlToValidate="txtRetypePassword" ControlToCompare="Password" Display="Dynamic" ErrorMessage="The passwords do not match."></asp:CompareValidator>
    <asp:RegularExpressionValidator ID="MinCharsLength" runat="server" ControlToValidate="Password" Display="Dynamic" ValidationExpression=".{6,}" ErrorMessage="The password needs at least 6 characters."></asp:RegularExpressionValidator>
    <asp:DropDownList ID="ddlTitle" runat="server"></asp:DropDownList>
    <asp:RequiredFieldValidator ID="rfFirstName" runat="server" ControlToValidate="txtFirstName" Display="Dynamic" ErrorMessage="Please specify your first name."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtFirstName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfLastname" runat="server" ControlToValidate="txtLastName" Display="Dynamic" ErrorMessage="Please specify your last name."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtLastName" runat="server"></asp:TextBox>
    <asp:RequiredFieldValidator ID="rfNRIC" runat="server" ControlToValidate="txtNRIC" Display="Dynamic" ErrorMessage="Please specify your ID."></asp:RequiredFieldValidator>
    <asp:TextBox ID="txtNRIC" runat="server"></asp:TextBox>
    <asp:DropDownList ID="ddlBirthdayDD" runat="server"><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem><asp:ListItem>24</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>26</asp:ListItem><asp:ListItem>27</asp:ListItem><asp:ListItem>28</asp:ListItem><asp:ListItem>29</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>31</asp:ListItem></asp:DropDownList>
    <asp:DropDownList ID="ddlBirthdayMM" runat="server"><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem></asp:DropDownList>
    <asp:TextBox ID="txtBirthdayYY" runat="server"></asp:TextBox>
    <asp:Button ID="btnSignup" runat="server" Text="Signup"></asp:Button>
    <asp:Label ID="Label1" runat="server"></asp:Label>
</form>
</body>
</html>

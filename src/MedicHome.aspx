<%@ Page Language="C#" %>
<html>
<head><title>Home</title></head>
<body>
    <%-- Where PortalLogin sends a signed-in portal user. --%>
    <p><a href="Profile.2.aspx">My profile</a> | <a href="PortalLogin.aspx">Sign out</a></p>
</body>
</html>

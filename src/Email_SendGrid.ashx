<%@ WebHandler Language="C#" Class="draraVel.Email_SendGrid" %>

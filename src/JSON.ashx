<%@ WebHandler Language="C#" Class="draraVel.JSON" %>

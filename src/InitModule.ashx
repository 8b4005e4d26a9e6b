<%@ WebHandler Language="C#" Class="draraVel.InitModule" %>

<%@ WebHandler Language="C#" Class="draraVel.Img" %>

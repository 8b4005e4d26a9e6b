<%@ WebHandler Language="C#" Class="draraVel.Photo" %>

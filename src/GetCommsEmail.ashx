<%@ WebHandler Language="C#" Class="draraVel.GetCommsEmail" %>

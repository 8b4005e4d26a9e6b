<%@ WebHandler Language="C#" Class="draraVel.JSONSessionRW" %>

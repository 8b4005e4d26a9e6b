<%@ WebHandler Language="C#" Class="draraVel.JSONSearch" %>

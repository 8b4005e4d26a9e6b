<%@ WebHandler Language="C#" Class="draraVel.FileHandler" %>

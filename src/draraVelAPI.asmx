<%@ WebService Language="C#" Class="draraVel.draraVelAPI" %>

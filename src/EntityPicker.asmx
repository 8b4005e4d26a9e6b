<%@ WebService Language="C#" Class="draraVel.EntityPicker" %>

<%@ WebHandler Language="C#" Class="draraVel.GroupRolePicker" %>

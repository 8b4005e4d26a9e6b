<%@ WebService Language="C#" Class="draraVel.GroupRolePicker" %>

<%@ Application Language="C#" Inherits="draraVel.Global_asax" %>

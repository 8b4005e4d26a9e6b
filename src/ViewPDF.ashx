<%@ WebHandler Language="C#" Class="draraVel.ViewPDF" %>

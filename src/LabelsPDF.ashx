<%@ WebHandler Language="C#" Class="draraVel.LabelsPDF" %>

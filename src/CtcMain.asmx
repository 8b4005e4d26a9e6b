<%@ WebService Language="C#" Class="draraVel.CtcMain" %>

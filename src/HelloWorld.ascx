<%@ Control Language="C#" %>
Hello World

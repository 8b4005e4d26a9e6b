<%@ Page Language="C#" Inherits="iFM.ViewFolder" %>

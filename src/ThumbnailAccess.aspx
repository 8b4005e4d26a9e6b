<%@ Page Language="C#" Inherits="iKnowledgeBase.FileAccessPage" %>

<%@ Page Language="C#" Inherits="IGWebAppSecure.PwdRetrieval" %>

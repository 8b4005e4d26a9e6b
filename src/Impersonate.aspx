<%@ Page Language="C#" Inherits="IGWebAppSecure.Impersonate" %>

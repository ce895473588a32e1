<%@ Application Language="C#" Inherits="SSWeb.Global" %>

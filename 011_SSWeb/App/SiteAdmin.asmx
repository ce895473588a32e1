<%@ WebService Language="C#" Class="SSWeb.SiteAdmin" %>

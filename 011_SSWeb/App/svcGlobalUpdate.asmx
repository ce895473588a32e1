<%@ WebService Language="C#" Class="SSWeb.svcGlobalUpdate" %>

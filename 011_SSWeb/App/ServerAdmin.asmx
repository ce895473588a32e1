<%@ WebService Language="C#" Class="SSWeb.ServerAdmin" %>

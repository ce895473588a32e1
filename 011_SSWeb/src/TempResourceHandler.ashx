<%@ WebHandler Language="C#" Class="SSWeb.TempResourceHandler" %>

<%@ WebService Language="C#" Class="SSWeb.ProductInfo" %>

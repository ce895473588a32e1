<%@ WebService Language="C#" CodeBehind="ProductInfo.cs" Class="SSWeb.Services.ProductInfo" %>

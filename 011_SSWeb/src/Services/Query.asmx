<%@ WebService Language="C#" CodeBehind="Query.cs" Class="SSWeb.Services.Query" %>

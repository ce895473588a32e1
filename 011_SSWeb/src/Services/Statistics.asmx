<%@ WebService Language="C#" CodeBehind="Statistics.cs" Class="SSWeb.Services.Statistics" %>

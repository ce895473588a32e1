<%@ WebService Language="C#" CodeBehind="SiteAdmin.asmx.cs" Class="SSWeb.Services.SiteAdmin" %>

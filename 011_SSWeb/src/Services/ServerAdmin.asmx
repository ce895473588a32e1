<%@ WebService Language="C#" CodeBehind="ServerAdmin.asmx.cs" Class="SSWeb.Services.ServerAdmin" %>

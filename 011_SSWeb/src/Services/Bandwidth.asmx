<%@ WebService Language="C#" CodeBehind="Bandwidth.asmx.cs" Class="SSWeb.Services.Bandwidth" %>

<%@ WebService Language="C#" CodeBehind="Diagnostics.asmx.cs" Class="SSWeb.Services.Diagnostics" %>

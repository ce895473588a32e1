<%@ WebService Language="C#" CodeBehind="SiteTuning.asmx.cs" Class="SSWeb.Services.SiteTuning" %>

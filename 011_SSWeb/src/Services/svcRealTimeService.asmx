<%@ WebService Language="C#" CodeBehind="svcRealTimeService.asmx.cs" Class="SSWeb.Services.svcRealTimeService" %>

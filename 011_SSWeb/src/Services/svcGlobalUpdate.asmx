<%@ WebService Language="C#" CodeBehind="svcGlobalUpdate.asmx.cs" Class="SSWeb.Services.svcGlobalUpdate" %>

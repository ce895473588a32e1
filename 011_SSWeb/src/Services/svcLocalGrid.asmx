<%@ WebService Language="C#" CodeBehind="svcLocalGrid.asmx.cs" Class="SSWeb.Services.svcLocalGrid" %>

<%@ WebHandler Language="C#" Class="SSWeb.Common.HttpHandlers.ReportDataHandler" %>

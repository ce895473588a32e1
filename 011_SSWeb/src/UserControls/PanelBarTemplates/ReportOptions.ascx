<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.PanelBarTemplates.ReportOptions" %>

<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.PanelBarTemplates.ReportOptions" %>
<hc:HyperTreeView ID="tvReports" runat="server" />

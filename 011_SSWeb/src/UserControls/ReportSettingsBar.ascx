<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.ReportSettingsBar" %>
<evw:DatePicker ID="ReportDateRange" runat="server" Mode="DateRange" />
<evw:DatePicker ID="ReportDatePicker" runat="server" />
<evw:MenuBar ID="reportMenuLine2" runat="server">
    <evw:MenuItem ID="ChartMenu" runat="server" />
    <evw:MenuItem ID="GroupMenu" runat="server" />
    <evw:MenuItem ID="SortMenu" runat="server" />
    <evw:MenuItem ID="FilterSetMenu" runat="server" />
    <evw:MenuItem ID="SpiderMenu" runat="server" />
    <evw:MenuItem ID="SEOEngineMenu" runat="server" />
    <evw:MenuItem ID="SEOSiteMenu" runat="server" />
    <evw:MenuItem ID="SEOKeywordMenu" runat="server" />
    <evw:MenuItem ID="ServerMenu" runat="server" />
    <evw:MenuItem ID="TableMenu" runat="server" />
</evw:MenuBar>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.ReportSettingsBar" %>
<evw:DatePicker ID="ReportDateRange" runat="server" Mode="DateRange" />
<evw:DatePicker ID="ReportDatePicker" runat="server" />
<evw:MenuBar ID="reportMenuLine2" runat="server">
    <evw:MenuItem ID="ChartMenu" runat="server" />
    <evw:MenuItem ID="GroupMenu" runat="server" ResourceID="@GroupBy" />
    <evw:MenuItem ID="SortMenu" runat="server" ResourceID="@SortBy" />
    <evw:MenuItem ID="FilterSetMenu" runat="server" ResourceID="@FilterSet" />
    <evw:MenuItem ID="SpiderMenu" runat="server" ResourceID="@Spider" />
    <evw:MenuItem ID="SEOEngineMenu" runat="server" ResourceID="@SearchEngine" />
    <evw:MenuItem ID="SEOSiteMenu" runat="server" />
    <evw:MenuItem ID="SEOKeywordMenu" runat="server" ResourceID="@Keyword" />
    <evw:MenuItem ID="ServerMenu" runat="server" ResourceID="@Server" />
    <evw:MenuItem ID="TableMenu" runat="server" ResourceID="@Rows" />
</evw:MenuBar>

<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.PanelBarTemplates.SitesView" %>
<%@ Register TagPrefix="uc" TagName="SearchBar" Src="~/UserControls/SearchBar.ascx" %>
<div id="SectionHeader" runat="server"></div>
<evw:MenuContext ID="contextMenu" runat="server" />
<evw:MenuBar ID="menuSites2" runat="server">
    <evw:MenuItem ID="btnNewSite" runat="server" />
    <evw:MenuItem ID="btnDelete" runat="server" ClientSideCommand="DoDelete()" />
    <evw:MenuItem ID="btnRefresh" runat="server" />
    <evw:MenuItem ID="menuSitesActions" runat="server">
        <evw:MenuItem ID="menuSelectAll" runat="server" />
        <evw:MenuItem ID="menuDelete" runat="server" />
        <evw:MenuItem ID="menuSeperator" runat="server" Mode="Separator" />
        <evw:MenuItem ID="menuViewSite" runat="server" />
        <evw:MenuItem ID="mnuMoveSite" runat="server" />
        <evw:MenuItem ID="mnuImportSite" runat="server" />
        <evw:MenuItem ID="mnuImportSEO" runat="server" />
        <evw:MenuItem ID="mnuReprossSite" runat="server" />
        <evw:MenuItem ID="mnuCancelReprocesslogs" runat="server" />
        <evw:MenuItem ID="mnuRunDiagnostics" runat="server" />
    </evw:MenuItem>
    <evw:MenuItem ID="menuSitesView" runat="server">
        <evw:MenuItem ID="menuSort" runat="server">
            <evw:MenuItem ID="menuSitesSortAsc" runat="server" Value="Asc" />
            <evw:MenuItem ID="menuSitesSortDesc" runat="server" Value="Desc" />
            <evw:MenuItem ID="menuSeperator2" runat="server" Mode="Separator" />
            <evw:MenuItem ID="menuSitesSortSiteName" runat="server" Value="Name" />
            <evw:MenuItem ID="menuSitesSortSiteId" runat="server" Value="SiteID" />
            <evw:MenuItem ID="menuSitesSortServer" runat="server" Value="ServerName" />
            <evw:MenuItem ID="menuSitesSortStatus" runat="server" Value="CurrentState" />
        </evw:MenuItem>
        <evw:MenuItem ID="menuSeperator3" runat="server" Mode="Separator" />
        <evw:MenuItem ID="menuColumns" runat="server" />
    </evw:MenuItem>
</evw:MenuBar>
<asp:HiddenField ID="TheSessionKey" runat="server" />
<asp:UpdatePanel ID="up1" runat="server" UpdateMode="Conditional"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:DropDownList ID="ddlServers" runat="server" />
<uc:SearchBar ID="SearchBar1" runat="server" />
<asp:LinkButton ID="lnkFilter" runat="server" />
<hc:SuperHyperGrid ID="hgSites" runat="server" />
<ev:JavascriptIncludeControl ID="CommonScripts1" runat="server" />
<ev:ScriptBlock ID="ScriptBlock1" runat="server" />

<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.PanelBarTemplates.CustomReportsView" %>
<%@ Register TagPrefix="uc" TagName="SearchBar" Src="~/UserControls/SearchBar.ascx" %>
<ev:ButtonBarIcon ID="btnRefresh" runat="server" />
<div id="SectionHeader" runat="server"></div>
<evw:MenuBar ID="menuItems" runat="server">
    <evw:MenuItem ID="btnDelete" runat="server" />
    <evw:MenuItem ID="btnNewSite" runat="server" />
    <evw:MenuItem ID="menuContactsActions" runat="server" />
    <evw:MenuItem ID="menuSelectAll" runat="server" />
    <evw:MenuItem ID="menuDelete" runat="server" />
</evw:MenuBar>
<evw:MenuContext ID="contextMenu" runat="server" />
<asp:HiddenField ID="TheSessionKey" runat="server" />
<uc:SearchBar ID="SearchBar1" runat="server" />
<asp:LinkButton ID="lnkFilter" runat="server" />
<ss:DeleteConfirmation ID="AP1" runat="server" />
<hc:SuperHyperGrid ID="hgSites" runat="server" />
<ev:ScriptBlock ID="ScriptBlock1" runat="server" />

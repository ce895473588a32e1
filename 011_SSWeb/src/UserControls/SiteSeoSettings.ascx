<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.SiteSeoSettings" %>
<hc:SettingsContainer ID="tblSEO" runat="server">
    <hc:NumberSetting ID="txtSeoMaxCampaigns" runat="server" />
    <hc:NumberSetting ID="txtSeoMaxKeywords" runat="server" />
    <hc:NumberSetting ID="txtSeoMaxCompetitors" runat="server" />
    <hc:NumberSetting ID="txtSeoMaxRanking" runat="server" />
</hc:SettingsContainer>

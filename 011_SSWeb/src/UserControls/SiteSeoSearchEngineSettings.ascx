<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.SiteSeoSearchEngineSettings" %>
<hc:SettingsContainer ID="tblSeoSearchEngines" runat="server">
    <hc:CheckBoxListSetting ID="chklistEngines" runat="server" />
</hc:SettingsContainer>

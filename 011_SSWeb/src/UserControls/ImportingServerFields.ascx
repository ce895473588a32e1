<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.ImportingServerFields" %>
<asp:UpdatePanel ID="UpdateServerSettings" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<hc:SettingsContainer ID="SettingsHeader" runat="server">
    <hc:SettingsHeader ID="Header" runat="server" />
    <hc:NumberSetting ID="txtSessionTimeout" runat="server" />
    <hc:NumberSetting ID="txtMaxSessions" runat="server" />
    <hc:DropDownSetting ID="lstDebugLevel" runat="server" />
    <hc:DropDownSetting ID="lstProfileSettings" runat="server" />
</hc:SettingsContainer>
<evw:TimeSetting ID="TimePicker" runat="server" />
<hc:SettingsContainer ID="CustomSettings" runat="server">
    <hc:NumberSetting ID="txtSiteTuningThreads" runat="server" />
    <hc:NumberSetting ID="txtReaderThreads" runat="server" />
    <hc:DropDownSetting ID="lstBasePriority" runat="server" />
    <hc:NumberSetting ID="txtIdleTimeBetweenLoops" runat="server" />
    <hc:NumberSetting ID="txtReaderTimeSlice" runat="server" />
    <hc:NumberSetting ID="txtRowsBeforeSleep" runat="server" />
    <hc:DropDownSetting ID="lstCompressionLevel" runat="server" />
</hc:SettingsContainer>

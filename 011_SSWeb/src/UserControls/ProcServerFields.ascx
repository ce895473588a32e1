<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.ProcServerFields" %>
<hc:SettingsContainer ID="tblOptions" runat="server">
    <hc:NumberSetting ID="txtSessionTimeout" runat="server" />
    <hc:NumberSetting ID="txtMaxSessions" runat="server" />
    <hc:NumberSetting ID="txtReaderTimeSlice" runat="server" />
    <hc:NumberSetting ID="txtReaderThreads" runat="server" />
    <hc:DropDownSetting ID="lstBasePriority" runat="server" />
    <hc:NumberSetting ID="txtRowsBeforeSleep" runat="server" />
    <hc:NumberSetting ID="txtRowSleepTime" runat="server" />
    <hc:NumberSetting ID="txtDebugLevel" runat="server" />
</hc:SettingsContainer>

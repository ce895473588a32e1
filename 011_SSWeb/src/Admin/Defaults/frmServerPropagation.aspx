<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Defaults.frmServerPropagation" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="tblProcessingCustom" runat="server">
        <hc:CheckBoxSetting ID="chkImportTimeDay" runat="server" />
        <hc:CheckBoxSetting ID="chkSessionTimeout" runat="server" />
        <hc:CheckBoxSetting ID="chkMaxSessions" runat="server" />
        <hc:CheckBoxSetting ID="chkDebugLevel" runat="server" />
        <hc:CheckBoxSetting ID="chkServerPreset" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="tblProcessing" runat="server">
        <hc:CheckBoxSetting ID="chkSiteTuningThreads" runat="server" />
        <hc:CheckBoxSetting ID="chkReaderThreads" runat="server" />
        <hc:CheckBoxSetting ID="chkBasePrioritys" runat="server" />
        <hc:CheckBoxSetting ID="chkIdleTimeLoops" runat="server" />
        <hc:CheckBoxSetting ID="chkReaderTimeSlice" runat="server" />
        <hc:CheckBoxSetting ID="chkRowsBeforeSleep" runat="server" />
        <hc:CheckBoxSetting ID="chkRowSleepTime" runat="server" />
        <hc:CheckBoxSetting ID="chkCompressionLevel" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

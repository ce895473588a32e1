<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmMoveSite" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:TextSetting ID="lblSiteID" runat="server" />
        <hc:TextSetting ID="lblSiteName" runat="server" />
        <hc:TextSetting ID="lblServerCurrent" runat="server" />
        <hc:DropDownSetting ID="lstDestinationServer" runat="server" />
        <hc:TextSetting ID="SmarterLogPath" runat="server" />
        <hc:TextSetting ID="LogExportPath" runat="server" />
        <hc:TextSetting ID="LogExportURL" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

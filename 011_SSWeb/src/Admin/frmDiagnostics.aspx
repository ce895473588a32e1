<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmDiagnostics" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:ButtonBarIcon ID="btnBack" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnStartCheck" runat="server" />
    <asp:UpdatePanel ID="updatePnl" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="scQuery" runat="server">
        <hc:TextSetting ID="lblSiteID" runat="server" />
        <hc:TextSetting ID="lblSiteName" runat="server" />
        <hc:CheckBoxSetting ID="chkXML" runat="server" />
        <hc:CheckBoxSetting ID="chkSiteHistory" runat="server" />
        <hc:CheckBoxSetting ID="chkZipFiles" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="scResults" runat="server">
        <hc:MultiLineTextSetting ID="txtResults" runat="server" />
        <hc:TextSetting ID="txtStatus" runat="server" />
    </hc:SettingsContainer>
    <asp:Timer ID="Timer1" runat="server" Enabled="false" />
</asp:Content>

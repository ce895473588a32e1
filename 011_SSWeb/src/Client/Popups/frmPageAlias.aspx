<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmPageAlias" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <div id="PageAliasGridChangeWarning" runat="server"></div>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:TextSetting ID="txtPage" runat="server" />
        <hc:TextSetting ID="txtAlias" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

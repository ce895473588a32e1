<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmStartSiteTuning" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:TextSetting ID="txtSiteUrl" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

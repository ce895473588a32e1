<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmImportFilter" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:DropDownSetting ID="lstType" runat="server" />
        <hc:TextSetting ID="txtIPAddress" runat="server" />
        <hc:TextSetting ID="txtPathAndFileName" runat="server" />
        <hc:TextSetting ID="txtRequestUri" runat="server" />
        <hc:TextSetting ID="txtDirectory" runat="server" />
        <hc:TextSetting ID="txtHostHeader" runat="server" />
    </hc:SettingsContainer>
    <hc:IPSettingRange ID="txtIpRange" runat="server" />
</asp:Content>

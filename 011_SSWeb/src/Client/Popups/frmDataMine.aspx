<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmDataMine" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnGetReport" runat="server" />
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:DropDownSetting ID="lstInteractiveReports" runat="server" />
        <hc:TextSetting ID="txtFilename" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

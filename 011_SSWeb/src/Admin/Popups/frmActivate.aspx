<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.Popups.frmActivate" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnNext" runat="server" />
    <hc:SettingsContainer ID="scLicenseKey" runat="server">
        <hc:TextSetting ID="txtLicenseKey" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="scLogin" runat="server" Visible="false">
        <hc:TextSetting ID="txtEmailAddress" runat="server" />
        <hc:PasswordSetting ID="txtPassword" runat="server" />
    </hc:SettingsContainer>
    <asp:Literal ID="lblNote" runat="server" />
</asp:Content>

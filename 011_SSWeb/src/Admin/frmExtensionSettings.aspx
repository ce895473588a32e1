<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmExtensionSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnReloadDefaults" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="tblAdministraativeEmails" runat="server">
        <hc:MultiLineTextSetting ID="txtDownloads" runat="server" />
        <hc:MultiLineTextSetting ID="txtDocuments" runat="server" />
        <hc:MultiLineTextSetting ID="txtDynamicPages" runat="server" />
        <hc:MultiLineTextSetting ID="txtImages" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

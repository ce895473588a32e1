<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmEmailReportSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnTest" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer runat="server">
        <hc:TextSetting ID="txtFromAddress" runat="server" />
        <hc:TextSetting ID="txtSMTPServer" runat="server" />
        <hc:CheckBoxSetting ID="chkSMTPAuthentication" runat="server" />
        <hc:TextSetting ID="txtAuthUsername" runat="server" />
        <hc:PasswordSetting ID="txtAuthPassword" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

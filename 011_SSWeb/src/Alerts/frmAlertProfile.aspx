<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Alerts.frmAlertProfile" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <hc:SettingsContainer ID="tblPopRetrievalSettings" runat="server">
        <hc:TextSetting ID="txtProfileName" runat="server" />
        <hc:TextCheckBoxSetting ID="txtEmail" runat="server" />
        <hc:TextCheckBoxSetting ID="txtSMS" runat="server" />
        <hc:TextCheckBoxSetting ID="txtMSN" runat="server" />
        <hc:CheckBoxSetting ID="chkPopup" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmImportDynamicPage" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <asp:UpdatePanel ID="UP1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:DropDownSetting ID="lstMatchOption" runat="server" />
        <hc:TextSetting ID="txtPage" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="SettingsContainer2" runat="server">
        <hc:MultiLineTextSetting ID="txtQueryStringVariables" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

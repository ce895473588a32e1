<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.Popups.frmLogLocation" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnOk" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:ExtensibleSetting ID="txtEx" runat="server" />
        <hc:TextSetting ID="txtWildcard" runat="server" />
        <hc:DropDownSetting ID="lstDefaultLogFileDays" runat="server" />
    </hc:SettingsContainer>
    <asp:TextBox ID="txtFolder" runat="server" />
</asp:Content>

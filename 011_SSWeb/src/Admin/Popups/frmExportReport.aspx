<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmExportReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnExport" runat="server" />
    <hc:SettingsContainer runat="server">
        <hc:DropDownSetting ID="lstExport" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmFilterSet" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="tblFilterSet" runat="server">
        <hc:TextSetting ID="txtName" runat="server" />
        <hc:MultiLineTextSetting ID="txtFiltersInclude" runat="server" />
        <hc:MultiLineTextSetting ID="txtFiltersExclude" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:CheckBoxSetting ID="chkSetAsDefault" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmViewLogs" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSearch" runat="server" />
        <evw:MenuItem ID="btnDownload" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="tblSelect" runat="server">
        <hc:DropDownSetting ID="ddlServer" runat="server" />
        <hc:DropDownSetting ID="ddType" runat="server" />
        <hc:TextSetting ID="txtSearchString" runat="server" />
    </hc:SettingsContainer>
    <evw:DateSetting ID="DatePicker" runat="server" />
    <hc:SettingsContainer ID="tblResults" runat="server">
        <hc:MultiLineTextSetting ID="txtResults" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

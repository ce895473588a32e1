<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.frmLicenseDetails" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnBuyNow" runat="server" />
        <evw:MenuItem ID="btnTrial" runat="server" />
        <evw:MenuItem ID="btnMoreInfo" runat="server" />
        <evw:MenuItem ID="btnCancel" runat="server" NavigateUrl="frmLicenseManager.aspx" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UP1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="scDetails" runat="server">
        <hc:TextSetting ID="lblLicenseKey" runat="server" />
        <hc:TextSetting ID="lblFeature" runat="server" />
        <hc:TextSetting ID="lblStatus" runat="server" />
        <hc:TextSetting ID="lblExpiration" runat="server" />
        <hc:TextSetting ID="lblLimits" runat="server" />
        <hc:TextSetting ID="lblTrial" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmSeoCampaignOverview" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
        <evw:MenuItem ID="btnAddKeyword" runat="server" />
        <evw:MenuItem ID="btnAddCompetitor" runat="server" />
        <evw:MenuItem ID="btnDelete" runat="server" />
    </evw:MenuBar>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:TextSetting ID="txtName" runat="server" />
        <hc:TextSetting ID="txtSiteUrl" runat="server" />
    </hc:SettingsContainer>
    <asp:LinkButton ID="RefreshGridLink" runat="server" />
    <h3><asp:Literal ID="lblKeywords" runat="server" /></h3>
    <hc:HyperGrid ID="grdKeywords" runat="server" />
    <h3><asp:Literal ID="lblCompetitors" runat="server" /></h3>
    <hc:HyperGrid ID="grdCompetitors" runat="server" />
</asp:Content>

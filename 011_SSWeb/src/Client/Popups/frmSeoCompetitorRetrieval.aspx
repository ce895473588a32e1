<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmSeoCompetitorRetrieval" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnNext" runat="server" />
    <ev:ButtonBarIcon ID="btnRetrieveCompetitors" runat="server" />
    <ev:ButtonBarIcon ID="btnBack" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <asp:LinkButton ID="lnkShowResults" runat="server" />
    <asp:MultiView ID="mv" runat="server">
        <asp:View ID="ViewInput" runat="server" />
        <asp:View ID="ViewProgress" runat="server" />
        <asp:View ID="ViewResults" runat="server" />
    </asp:MultiView>
    <hc:SettingsContainer ID="tblMain" runat="server">
        <hc:DropDownSetting ID="ddOption" runat="server" />
        <hc:TextSetting ID="txtSiteUrl" runat="server" />
        <hc:MultiLineTextSetting ID="txtKeywords" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="tblProgress" runat="server">
        <hc:TextSetting ID="lblProgress" runat="server" />
        <hc:TextSetting ID="lblKeywords" runat="server" />
    </hc:SettingsContainer>
    <hc:HyperGrid ID="grdCompetitors" runat="server" />
</asp:Content>

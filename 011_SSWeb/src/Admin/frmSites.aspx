<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmSites" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="SearchBar" Src="~/UserControls/SearchBar.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="BPH" runat="server">
    <ev:ButtonBarIcon ID="btnNew" runat="server" ResourceIDGlobal="@New" />
    <ev:ButtonBarIcon ID="btnEdit" runat="server" ResourceIDGlobal="@Edit" />
    <ev:ButtonBarIcon ID="btnDelete" runat="server" ResourceIDGlobal="@Delete" />
    <evw:MenuBar ID="menuAction" runat="server">
        <evw:MenuItem ID="menuActionRoot" runat="server" ResourceID="@Actions" />
    </evw:MenuBar>
    <ev:ButtonBarIcon ID="btnRefresh" runat="server" ResourceIDGlobal="@Refresh" />
</asp:Content>
<asp:Content ID="Content2" ContentPlaceHolderID="SPH" runat="server">
    <uc:SearchBar ID="searchBar" runat="server" />
</asp:Content>
<asp:Content ID="Content3" ContentPlaceHolderID="MPH" runat="server">
    <ev:HyperContextMenu ID="HyperContextMenu1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
        <hc:HyperGrid ID="HyperGrid1" runat="server" />
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
        <hc:HyperPager ID="HyperPager1" runat="server" />
        <asp:Label ID="lblSiteCounter" runat="server" />
    </ContentTemplate></asp:UpdatePanel>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmUsers" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="SearchBar" Src="~/UserControls/SearchBar.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnAdd" runat="server" />
        <evw:MenuItem ID="btnEdit" runat="server" />
        <evw:MenuItem ID="btnDelete" runat="server" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextMenu" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel5" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <uc:SearchBar ID="searchBar" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <asp:LinkButton ID="lnkRefresh" runat="server" />
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

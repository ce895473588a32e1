<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmSiteTuningErrors" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="SearchBar" Src="~/UserControls/SearchBar.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel5" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <uc:SearchBar ID="SearchBar1" runat="server" />
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnEdit" runat="server" />
        <evw:MenuItem ID="menuActions" runat="server" />
        <evw:MenuItem ID="btnDismiss" runat="server" Value="Dismiss" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextMenuSiteTuning" runat="server" />
    <asp:Literal ID="lblHelpMessage" runat="server" />
    <ev:ButtonBarImageIcon ID="btnGenerateReport" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <asp:Button ID="btnShowReport" runat="server" />
    <asp:UpdatePanel ID="UP1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SuperHyperGrid ID="hgSiteErrors" runat="server" />
    <asp:HiddenField ID="SessionKey" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.frmLicenseManager" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnActivate" runat="server" />
        <evw:MenuItem ID="btnReactivate" runat="server" />
        <evw:MenuItem ID="btnDetails" runat="server" />
        <evw:MenuItem ID="btnBuyNow" runat="server" />
        <evw:MenuItem ID="btnTrial" runat="server" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextMenu" runat="server" />
    <asp:UpdatePanel ID="UP1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

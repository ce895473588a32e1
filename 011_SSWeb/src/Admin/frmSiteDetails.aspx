<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.frmSiteDetails" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnEdit" runat="server" />
        <evw:MenuItem ID="btnDelete" runat="server" />
        <evw:MenuItem ID="btnViewStats" runat="server" />
        <evw:MenuItem ID="btnImpersonateUser" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:TiledItem ID="tiledDetails" runat="server" />
    <ev:TiledItem ID="tiledNotes" runat="server" />
    <ev:TiledItem ID="tiledNotes2" runat="server" />
    <ev:TiledItem ID="tiledNotes3" runat="server" />
    <asp:LinkButton ID="lnkUpdate" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmServers" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnNew" runat="server" ResourceID="@New" />
        <evw:MenuItem ID="btnEdit" runat="server" ResourceID="@Edit" />
        <evw:MenuItem ID="btnDelete" runat="server" ResourceID="@Delete" />
        <evw:MenuItem ID="btnRefresh" runat="server" ResourceID="@Refresh" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextMenu" runat="server" />
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

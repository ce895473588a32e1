<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmEmailReports" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnAdd" runat="server" />
        <evw:MenuItem ID="btnEdit" runat="server" />
        <evw:MenuItem ID="ActionsMenu" runat="server" />
        <evw:MenuItem ID="menuSendNow" runat="server" Value="SendNow" />
        <evw:MenuItem ID="btnDelete" runat="server" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextMenu" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <asp:LinkButton ID="lnkRefresh" runat="server" />
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Client.frmSiteTuning" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="UpdateStatus" runat="server" />
        <evw:MenuItem ID="btnScanNow" runat="server" NavigateUrl="javascript:SpawnHyperWindow('Popups/frmStartSiteTuning.aspx', 400, 160, null);" />
        <evw:MenuItem ID="btnScanStarted" runat="server" />
        <evw:MenuItem ID="btnStopScan" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel5" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:TiledItem ID="detailItems" runat="server" />
    <ev:TiledItem ID="resultItems" runat="server" />
</asp:Content>

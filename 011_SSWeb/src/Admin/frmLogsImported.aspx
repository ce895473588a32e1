<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmLogsImported" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnRefresh" runat="server" />
    <ev:HyperContextMenu ID="HyperContextMenu1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperPager ID="HyperPager1" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmSeoProcessingStatus" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnRefresh" runat="server" />
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

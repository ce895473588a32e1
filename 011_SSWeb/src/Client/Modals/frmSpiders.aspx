<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Client.Modals.frmSpiders" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnOK" runat="server" />
    <hc:HyperGrid ID="spiderHyperGrid" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmDeleteConfirm" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnDelete" runat="server" />
    <hc:TextSetting ID="lblConfirm" runat="server" />
</asp:Content>

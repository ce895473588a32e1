<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.frmEmptyPreviewOuter" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnPlaceholder" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
</asp:Content>

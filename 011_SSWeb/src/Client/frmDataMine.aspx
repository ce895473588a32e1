<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Client.frmDataMineStart" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
</asp:Content>

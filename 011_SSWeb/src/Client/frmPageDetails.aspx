<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmPageDetails" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:TiledItem ID="detailItems" runat="server" />
    <asp:Literal ID="lblInfo" runat="server" />
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmSeoAddItems" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnAddItems" runat="server" />
    <asp:DropDownList ID="lstCollections" runat="server" />
</asp:Content>

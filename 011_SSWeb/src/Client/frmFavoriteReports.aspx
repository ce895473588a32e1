<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Client.frmFavoriteReports" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnNew" runat="server" NavigateURL="frmFavoriteReport.aspx" />
    <ev:ButtonBarEditIcon ID="EditButton" runat="server" />
    <ev:ButtonBarDeleteIcon ID="DeleteButton" runat="server" />
    <asp:UpdatePanel ID="GridUpdatePanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

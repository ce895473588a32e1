<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmSeoCampaignsOverview" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="NewButton" runat="server" />
    <ev:ButtonBarDeleteIcon ID="DeleteButton" runat="server" />
    <asp:Literal ID="lblNoCampaigns" runat="server" />
    <asp:UpdatePanel ID="GridUpdatePanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmSeoCompetitorEvaluation" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnRetrieveCompetitors" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <div id="actionButtons" runat="server"></div>
    <ev:ButtonBarIcon ID="btnAddCompetitors" runat="server" />
    <ev:ButtonBarIcon ID="btnEmail" runat="server" />
    <ev:ButtonBarIcon ID="btnExport" runat="server" />
    <ev:ButtonBarIcon ID="btnPrint" runat="server" />
    <asp:TextBox ID="txtCollectionGuid" runat="server" />
    <ev:HyperContextMenu ID="HyperContextMenu1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SuperHyperGrid ID="grdCompetitors" runat="server" />
    <asp:Button ID="btnRefreshGridDummy" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmPrintPreview" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Literal ID="lblSiteNameHeader" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmViewOverviewReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Literal ID="txtRenderedReport" runat="server" />
    <asp:Label ID="txtImportStatus" runat="server" />
</asp:Content>

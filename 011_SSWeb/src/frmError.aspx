<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmError" MasterPageFile="~/MasterPages/dummy.master" %>
<asp:Content ContentPlaceHolderID="BPH" runat="server">
    <ev:ButtonBarIcon ID="BackIcon" runat="server" ResourceIDGlobal="@Back" />
</asp:Content>
<asp:Content ContentPlaceHolderID="MPH" runat="server">
    <p><ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" ResourceIDPage="Page" /></p>
    <asp:Label ID="lblPageName" runat="server" />
    <p><ev:GlobalizedLabel ID="GlobalizedLabel2" runat="server" ResourceIDPage="Error" /></p>
    <asp:Label ID="lblError" runat="server" />
</asp:Content>

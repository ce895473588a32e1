<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmPrintPreview" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:JavascriptIncludeControl ID="CommonScripts1" runat="server" />
    <ev:JavascriptIncludeControl ID="CommonScripts2" runat="server" />
</asp:Content>

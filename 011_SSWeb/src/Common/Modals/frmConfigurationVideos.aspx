<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.Popups.frmConfigurationVideos" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnNo" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnYes" runat="server" />
    <ev:GlobalizedLabel ID="lblVideoMessage" runat="server" />
</asp:Content>

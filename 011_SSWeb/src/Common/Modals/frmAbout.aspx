<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Common.Modals.frmAbout" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnClose" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <asp:Literal ID="ProductName" runat="server" />
    <asp:Literal ID="ProductVersion" runat="server" />
    <asp:Literal ID="CopyrightInfo" runat="server" />
    <asp:Literal ID="RightsInfo" runat="server" />
    <asp:Literal ID="aboutDisclaimer" runat="server" />
</asp:Content>

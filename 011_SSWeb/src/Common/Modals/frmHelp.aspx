<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.Popups.frmHelp" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="CancelButton" runat="server" />
    <asp:Label ID="InjectScript" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
    <asp:Literal ID="HelpForThisPage" runat="server" />
    <asp:Literal ID="HelpContents" runat="server" />
    <asp:Literal ID="HelpSearch" runat="server" />
    <asp:Literal ID="ProductName" runat="server" />
    <asp:Literal ID="CopyrightPlaceholder" runat="server" />
    <a id="STLink" runat="server"></a>
</asp:Content>

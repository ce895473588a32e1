<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmDeleteServer" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Label ID="lblUserName" runat="server" />
    <asp:Label ID="lblServerID" runat="server" />
    <asp:Label ID="Label6" runat="server" />
    <asp:Label ID="lblServerIP" runat="server" />
    <asp:Label ID="lblFName" runat="server" />
    <asp:Label ID="lblServerName" runat="server" />
    <asp:LinkButton ID="btnYes" runat="server" />
    <ev:CustomPageTitle ID="CustomPageTitle1" runat="server" />
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="OKButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelButton" runat="server" />
    <asp:LinkButton ID="btnNo" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel4" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel5" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel6" runat="server" />
</asp:Content>

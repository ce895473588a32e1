<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmReprocessServer" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="OKButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelButton" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL2" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL3" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL4" runat="server" />
    <asp:Label ID="lblSiteName" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL5" runat="server" />
    <asp:Label ID="lblServerID" runat="server" />
</asp:Content>

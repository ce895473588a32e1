<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmDeleteSite" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Label ID="Label6" runat="server" />
    <asp:Label ID="lblSiteID" runat="server" />
    <asp:Label ID="lblUserName" runat="server" />
    <asp:Label ID="lblSiteName" runat="server" />
    <asp:CheckBox ID="RemoveFilesBox" runat="server" />
    <asp:LinkButton ID="btnYes" runat="server" />
    <ev:CustomPageTitle ID="CustomPageTitle1" runat="server" />
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="OKButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelButton" runat="server" />
    <asp:LinkButton ID="btnNo" runat="server" />
</asp:Content>

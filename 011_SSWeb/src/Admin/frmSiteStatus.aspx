<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmSiteStatus" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="ca" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Label ID="lblServiceStatus" runat="server" />
    <asp:Label ID="CurrentAction" runat="server" />
    <asp:Label ID="ErrorList" runat="server" />
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="Refresh" runat="server" />
    <skin:SkinTextImageButton ID="Skintextimagebutton1" runat="server" />
    <skin:IconBarSeparator ID="IconBarSeparator1" runat="server" />
    <asp:Label ID="RowCounterLabel" runat="server" />
    <asp:Label ID="NavigationLabel" runat="server" />
    <table><tr id="FooterLabelRow" runat="server"><td></td></tr></table>
    <ca:Menu ID="ActionMenu" runat="server" />
    <asp:Label ID="SiteNameTitle" runat="server" />
    <ev:HoverGrid ID="dgResults" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
    <skin:SkinTextImageButton ID="StartSite" runat="server" />
    <skin:SkinTextImageButton ID="PauseSite" runat="server" />
    <skin:SkinTextImageButton ID="DisableSite" runat="server" />
    <table><tr><td id="StartCol" runat="server"></td></tr></table>
    <table><tr><td id="PauseCol" runat="server"></td></tr></table>
    <table><tr><td id="DisableCol" runat="server"></td></tr></table>
    <table><tr><td id="BlankCol2" runat="server"></td></tr></table>
    <table><tr><td id="BlankCol" runat="server"></td></tr></table>
    <asp:Literal ID="NoMenuPlaceholder" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel4" runat="server" />
</asp:Content>

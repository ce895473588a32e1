<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmIISImport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="BeginListButton" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel11" runat="server" />
    <asp:DropDownList ID="lstServers" runat="server" />
    <asp:Image ID="WaitingGraphic" runat="server" />
    <table id="ChooseServerTable" runat="server"><tr><td></td></tr></table>
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <skin:SkinTextImageButton ID="RefreshButton" runat="server" />
    <table id="SelectSitesTable" runat="server"><tr><td></td></tr></table>
    <asp:CheckBoxList ID="SiteCheckList" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel4" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
    <asp:TextBox ID="AdminUsername" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel5" runat="server" />
    <asp:TextBox ID="AdminPassword" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel6" runat="server" />
    <asp:TextBox ID="SmarterLogDir" runat="server" />
    <table id="DefaultSettingsTable" runat="server"><tr><td></td></tr></table>
    <skin:SkinTextImageButton ID="SelectSitesBack" runat="server" />
    <skin:IconBarSeparator ID="SelectSitesBackSep" runat="server" />
    <skin:SkinTextImageButton ID="SelectSitesNext" runat="server" />
    <skin:SkinTextImageButton ID="DefaultSettingsBack" runat="server" />
    <skin:IconBarSeparator ID="IconBarSeparator1" runat="server" />
    <skin:SkinTextImageButton ID="DefaultSettingsNext" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel7" runat="server" />
    <table id="CompleteTable" runat="server"><tr><td></td></tr></table>
    <skin:SkinTextImageButton ID="BackToSitesButton" runat="server" />
    <table id="WaitingTable" runat="server"><tr><td></td></tr></table>
</asp:Content>

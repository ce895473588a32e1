<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmIISImport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <div class="error"><%= ErrorText %></div>
    <table id="ChooseServerTable" runat="server"><tr><td>
        <ev:GlobalizedLabel ID="Globalizedlabel11" runat="server" />
        <asp:DropDownList ID="lstServers" runat="server" />
        <skin:SkinTextImageButton ID="BeginListButton" runat="server" />
    </td></tr></table>
    <table id="WaitingTable" runat="server"><tr><td>
        <asp:Image ID="WaitingGraphic" runat="server" />
        <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
        <skin:SkinTextImageButton ID="RefreshButton" runat="server" />
    </td></tr></table>
    <table id="SelectSitesTable" runat="server"><tr><td>
        <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
        <asp:CheckBoxList ID="SiteCheckList" runat="server" />
        <skin:SkinTextImageButton ID="SelectSitesBack" runat="server" />
        <skin:IconBarSeparator ID="SelectSitesBackSep" runat="server" />
        <skin:SkinTextImageButton ID="SelectSitesNext" runat="server" />
    </td></tr></table>
    <table id="DefaultSettingsTable" runat="server"><tr><td>
        <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
        <ev:GlobalizedLabel ID="Globalizedlabel4" runat="server" />
        <asp:TextBox ID="AdminUsername" runat="server" />
        <ev:GlobalizedLabel ID="Globalizedlabel5" runat="server" />
        <asp:TextBox ID="AdminPassword" runat="server" />
        <ev:GlobalizedLabel ID="Globalizedlabel6" runat="server" />
        <asp:TextBox ID="SmarterLogDir" runat="server" />
        <skin:SkinTextImageButton ID="DefaultSettingsBack" runat="server" />
        <skin:IconBarSeparator ID="IconBarSeparator1" runat="server" />
        <skin:SkinTextImageButton ID="DefaultSettingsNext" runat="server" />
    </td></tr></table>
    <table id="CompleteTable" runat="server"><tr><td>
        <ev:GlobalizedLabel ID="Globalizedlabel7" runat="server" />
        <skin:SkinTextImageButton ID="BackToSitesButton" runat="server" />
    </td></tr></table>
</asp:Content>

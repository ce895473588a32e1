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
    <table><tr id="FooterLabelRow" runat="server"><td><asp:Label ID="RowCounterLabel" runat="server" /></td><td><asp:Label ID="NavigationLabel" runat="server" /></td></tr></table>
    <ca:Menu ID="ActionMenu" runat="server" />
    <asp:Label ID="SiteNameTitle" runat="server" />
    <ev:HoverGrid ID="dgResults" runat="server" AutoGenerateColumns="false">
        <PagerStyle Visible="false" />
        <Columns>
            <asp:BoundColumn DataField="Filename" />
            <asp:BoundColumn DataField="LastTimeStampFormatted" />
            <asp:BoundColumn DataField="RowsParsed" />
            <asp:BoundColumn DataField="RowsSkipped" />
        </Columns>
    </ev:HoverGrid>
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
    <table><tr>
        <td id="StartCol" runat="server"><skin:SkinTextImageButton ID="StartSite" runat="server" /></td>
        <td id="PauseCol" runat="server"><skin:SkinTextImageButton ID="PauseSite" runat="server" /></td>
        <td id="DisableCol" runat="server"><skin:SkinTextImageButton ID="DisableSite" runat="server" /></td>
        <td id="BlankCol2" runat="server"></td>
        <td id="BlankCol" runat="server"></td>
    </tr></table>
    <div class="error"><%= ErrorText %></div>
    <asp:Literal ID="NoMenuPlaceholder" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel4" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmSkins" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
    <skin:SkinTextImageButton ID="UploadSkinButton" runat="server" />
    <skin:IconBarSeparator ID="IconBarSeparator1" runat="server" />
    <skin:SkinTextImageButton ID="SkinOptions" runat="server" />
    <ev:HoverGrid ID="HoverGridSkins" runat="server" AutoGenerateColumns="false">
        <Columns>
            <asp:BoundColumn DataField="deleteLink" />
            <asp:HyperLinkColumn DataNavigateUrlField="editURL" DataTextField="SkinName" />
            <asp:BoundColumn DataField="SkinDescription" />
        </Columns>
    </ev:HoverGrid>
    <ev:CustomPageTitle ID="Custompagetitle1" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <skin:SkinTextImageButton ID="Skintextimagebutton1" runat="server" />
    <skin:SkinTextImageButton ID="Skintextimagebutton2" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel6" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel8" runat="server" />
    <table id="ListTable" runat="server"><tr><td></td></tr></table>
    <table id="UploadSkinTable" runat="server"><tr><td></td></tr></table>
    <input type="file" id="File1" runat="server" />
</asp:Content>

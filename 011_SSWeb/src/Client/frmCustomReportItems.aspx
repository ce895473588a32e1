<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmCustomReportItems" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <ev:HoverGrid ID="HoverGridResults" runat="server" AutoGenerateColumns="false">
        <Columns>
            <asp:BoundColumn DataField="NavLinks" />
            <asp:BoundColumn DataField="FriendlyName" />
            <asp:BoundColumn DataField="DeleteLink" />
        </Columns>
    </ev:HoverGrid>
    <ev:CustomPageTitle ID="Custompagetitle1" runat="server" />
    <skin:SkinTextImageButton ID="AddReportImageButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelTextImageButton" runat="server" />
</asp:Content>

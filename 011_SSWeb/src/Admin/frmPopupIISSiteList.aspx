<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmPopupIISSiteList" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <skin:SkinTextImageButton ID="OKImageButton" runat="server" />
    <asp:ListBox ID="iisSiteListBox" runat="server" />
    <div id="jsLabel" runat="server"></div>
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <skin:SkinTextImageButton ID="CancelTextImageButton" runat="server" />
</asp:Content>

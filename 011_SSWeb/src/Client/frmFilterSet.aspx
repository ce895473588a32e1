<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmFilterSet" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="SaveButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelTextImageButton" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <asp:TextBox ID="txtName" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <table id="reportItemTable" runat="server"></table>
    <ev:AutoCheckbox ID="chkSetAsDefault" runat="server" />
    <asp:TextBox ID="txtFilters" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmChangePW" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle1" runat="server" />
    <skin:SkinTextImageButton ID="SaveTextImageButton" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel6" runat="server" />
    <asp:TextBox ID="txtPass1" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel7" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <asp:TextBox ID="OldPassword" runat="server" />
    <asp:TextBox ID="txtPass2" runat="server" />
</asp:Content>

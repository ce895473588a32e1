<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.About.About" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Literal ID="ProductName" runat="server" />
    <asp:Literal ID="ProductVersion" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <a id="STLink" runat="server"></a>
</asp:Content>

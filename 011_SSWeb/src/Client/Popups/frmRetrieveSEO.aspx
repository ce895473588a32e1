<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmRetrieveSEO" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnOk" runat="server" />
    <hc:TextSetting ID="lblRetrieveSeo" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.Reprocess" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnOk" runat="server" />
    <asp:Literal ID="lblReprocess" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmDeleteConfirmation" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnOk" runat="server" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <hc:TextSetting ID="lblNoteText" runat="server" />
</asp:Content>

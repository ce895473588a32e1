<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmExportReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnExport" runat="server" />
    <hc:DropDownSetting ID="lstExport" runat="server" />
</asp:Content>

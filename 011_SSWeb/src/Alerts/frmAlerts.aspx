<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Alerts.frmAlerts" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnAdd" runat="server" />
    <ev:ButtonBarEditIcon ID="btnEdit" runat="server" />
    <ev:ButtonBarDeleteIcon ID="btnDelete" runat="server" />
    <ev:ButtonBarIcon ID="btnShowHideSearchBar" runat="server" />
    <ev:GlobalizedLabel ID="lblSearch" runat="server" />
    <asp:TextBox ID="txtSearchString" runat="server" />
    <asp:DropDownList ID="lstColumn" runat="server" />
    <ev:ButtonBarIcon ID="btnGo" runat="server" />
    <ev:ButtonBarIcon ID="btnClear" runat="server" />
    <ev:HyperContextMenu ID="HyperContextMenu1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

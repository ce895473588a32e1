<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Alerts.frmAlertProfiles" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnAddProfile" runat="server" />
    <ev:ButtonBarEditIcon ID="EditIcon" runat="server" />
    <ev:ButtonBarDeleteIcon ID="DeleteIcon" runat="server" />
    <ev:ButtonBarIcon ID="btnShowHideSearchBar" runat="server" />
    <ev:GlobalizedLabel ID="lblSearch" runat="server" />
    <asp:TextBox ID="txtSearchString" runat="server" />
    <asp:DropDownList ID="lstColumn" runat="server" />
    <ev:ButtonBarIcon ID="btnGo" runat="server" />
    <ev:ButtonBarIcon ID="btnClear" runat="server" />
    <ev:HyperContextMenu ID="HyperContextMenu1" runat="server" />
    <asp:UpdatePanel ID="UP1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

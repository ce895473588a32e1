<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmServerChange" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:DropDownList ID="lstServer" runat="server" />
</asp:Content>
<asp:Content ID="Content2" ContentPlaceHolderID="BPH" runat="server">
    <ev:ButtonBarIcon ID="btnOk" runat="server" ResourceIDGlobal="@OK" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmSiteFileBrowser" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnOK" runat="server" />
    <asp:TextBox ID="txtPath" runat="server" />
    <asp:HiddenField ID="hfPath" runat="server" />
    <asp:LinkButton ID="lnkDir" runat="server" />
    <hc:HyperTreeView ID="tvSiteBrowser" runat="server" />
</asp:Content>

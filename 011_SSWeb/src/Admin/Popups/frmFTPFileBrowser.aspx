<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmFTPFileBrowser" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="ca" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <skin:SkinTextImageButton ID="OKImageButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelTextImageButton" runat="server" />
    <ca:TreeView ID="TreeView1" runat="server" />
    <asp:TextBox ID="SelectedNode" runat="server" />
    <asp:Literal ID="TipTextPlaceholder" runat="server" />
    <div id="jsLabel" runat="server"></div>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmCancelReprocessLogs" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnOk" runat="server" />
    <asp:Literal ID="lblCancelReprocess" runat="server" />
</asp:Content>

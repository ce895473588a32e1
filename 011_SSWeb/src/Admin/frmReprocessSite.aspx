<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmReprocessSite" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ResourceIDGlobal="@Cancel" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnOk" runat="server" ResourceIDGlobal="@OK" />
    <asp:Literal ID="lblNote" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.Popups.frmEventGroup" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="CancelButton" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="SaveButton" runat="server" />
    <div id="lblDeleteConfirm" runat="server"></div>
    <asp:Label ID="lblConfirm" runat="server" />
    <table id="tblEdit" runat="server">
        <tr id="RenameRow" runat="server"></tr>
        <tr id="ParentRow" runat="server"></tr>
    </table>
    <ev:GlobalizedLabel ID="Globalizedlabel2" runat="server" />
    <asp:Label ID="lblOldFolderName" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />
    <ev:HyperTextBox ID="txtFolderName" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel3" runat="server" />
    <asp:DropDownList ID="ddlParent" runat="server" />
</asp:Content>

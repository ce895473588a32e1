<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmCustomReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
        <evw:MenuItem ID="btnAdd" runat="server" />
        <evw:MenuItem ID="btnEdit" runat="server" />
        <evw:MenuItem ID="btnDelete" runat="server" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextMenuCustomReport" runat="server" />
    <hc:HyperTabStrip ID="TabStrip" runat="server" />
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:TextSetting ID="txtName" runat="server" />
    </hc:SettingsContainer>
    <asp:LinkButton ID="RefreshGridLink" runat="server" />
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

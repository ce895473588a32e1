<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmSkins" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="pnlUpdate" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:DropDownSetting ID="lstSkins" runat="server" />
        <hc:CheckBoxSetting ID="chkEnable" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

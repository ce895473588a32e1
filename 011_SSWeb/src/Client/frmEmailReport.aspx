<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmEmailReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="pnlUpdate" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="tblOptions" runat="server">
        <hc:DropDownSetting ID="lstReports" runat="server" />
        <hc:DropDownSetting ID="lstFrequency" runat="server" />
        <hc:TextSetting ID="txtTo" runat="server" />
        <hc:TextSetting ID="txtCC" runat="server" />
        <hc:TextSetting ID="txtSubject" runat="server" />
        <hc:DropDownSetting ID="lstEmailFormat" runat="server" />
        <hc:DropDownSetting ID="lstLanguage" runat="server" />
        <hc:CheckBoxSetting ID="chkCharts" runat="server" />
        <hc:MultiLineTextSetting ID="txtMessage" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

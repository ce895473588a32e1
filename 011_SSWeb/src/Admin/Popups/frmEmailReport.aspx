<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmEmailReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnSend" runat="server" />
    <asp:UpdatePanel ID="Update1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer runat="server">
        <hc:TextSetting ID="txtTo" runat="server" />
        <hc:TextSetting ID="txtCC" runat="server" />
        <hc:TextSetting ID="txtSubject" runat="server" />
        <hc:DropDownSetting ID="lstEmailFormat" runat="server" />
        <hc:CheckBoxSetting ID="chkCharts" runat="server" />
        <hc:MultiLineTextSetting ID="txtMessage" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.Popups.frmSeoKeyword" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:SettingsContainer ID="tblAdd" runat="server">
        <hc:TextSetting ID="txtSearchPhrase" runat="server" />
        <hc:MultiLineTextSetting ID="txtSearchPhraseAdd" runat="server" />
        <hc:CheckBoxSetting ID="chkEnabled" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

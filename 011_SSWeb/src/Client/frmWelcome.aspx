<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmWelcome" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <div id="divNormalPage" runat="server"></div>
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <div id="Div1" runat="server"></div>
    <asp:Literal ID="LeftTextAreaPreface" runat="server" />
    <asp:Literal ID="lblLeftTextArea" runat="server" />
    <asp:UpdatePanel ID="AjaxUpdatePnl" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <asp:MultiView ID="mvWizard" runat="server">
        <asp:View ID="ViewPasswordRecovery" runat="server" />
        <asp:View ID="ViewDone" runat="server" />
    </asp:MultiView>
    <hc:SettingsHeader ID="G9" runat="server" />
    <hc:TextSetting ID="txtSiteName" runat="server" />
    <hc:TextSetting ID="txtAccountName" runat="server" />
    <hc:TextSetting ID="txtEmailAddress" runat="server" />
    <hc:SettingsHeader ID="SettingsHeader1" runat="server" />
    <hc:TextSetting ID="txtDoneMsg" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmForgotPassword" MasterPageFile="~/MasterPages/dummy.master" %>
<asp:Content ContentPlaceHolderID="BPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel2" runat="server" UpdateMode="Always"><ContentTemplate>
        <div id="divNormalPage" runat="server">
            <ev:ButtonBarIcon ID="btnBack" runat="server" ResourceIDGlobal="@Back" />
            <ev:ButtonBarIcon ID="btnNext" runat="server" ResourceIDGlobal="@Next" />
            <ev:ButtonBarIcon ID="btnSave" runat="server" ResourceIDGlobal="@OK" />
        </div>
    </ContentTemplate></asp:UpdatePanel>
</asp:Content>
<asp:Content ContentPlaceHolderID="MPH" runat="server">
    <asp:UpdatePanel ID="UpdatePanel1" runat="server" UpdateMode="Always"><ContentTemplate>
        <div id="Div1" runat="server" class="lefttext">
            <asp:Literal ID="LeftTextAreaPreface" runat="server" />
            <asp:Literal ID="lblLeftTextArea" runat="server" />
        </div>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdatePanel ID="AjaxUpdatePnl" runat="server" UpdateMode="Always"><ContentTemplate>
        <asp:MultiView ID="mvWizard" runat="server">
            <asp:View ID="ViewPasswordRecovery" runat="server">
                <hc:SettingsContainer ID="SettingsContainer1" runat="server">
                    <hc:SettingsHeader ID="G9" runat="server" LabelResourceID="@ResetPassword" />
                    <hc:TextSetting ID="txtSiteID" runat="server" LabelResourceID="@SiteName" RequiresValue="true" />
                    <hc:TextSetting ID="txtEmailAddress" runat="server" LabelResourceID="@EmailAddress" RequiresValue="true" RequiresEmail="true" />
                </hc:SettingsContainer>
                <hc:SettingsContainer ID="SettingsContainer3" runat="server">
                    <hc:SettingsHeader ID="SettingsHeader2" runat="server" />
                </hc:SettingsContainer>
                <p><asp:Image ID="imgCaptcha" runat="server" /><br /><asp:TextBox ID="txtCaptcha" runat="server" /></p>
            </asp:View>
            <asp:View ID="ViewDone" runat="server">
                <hc:SettingsContainer ID="SettingsContainer2" runat="server">
                    <hc:SettingsHeader ID="SettingsHeader1" runat="server" LabelResourceID="@ResetPassword" />
                    <hc:TextSetting ID="txtDoneMsg" runat="server" ReadOnly="true" />
                </hc:SettingsContainer>
            </asp:View>
        </asp:MultiView>
    </ContentTemplate></asp:UpdatePanel>
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmDefaultSiteSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="SiteSeoSearchEngineSettings" Src="~/UserControls/SiteSeoSearchEngineSettings.ascx" %>
<%@ Register TagPrefix="uc" TagName="SiteSeoSettings" Src="~/UserControls/SiteSeoSettings.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <hc:HyperTabStrip ID="HyperTabStrip1" runat="server">
        <hc:HyperTabItem ID="HyperTabItem1" runat="server" />
        <hc:HyperTabItem ID="HyperTabItem2" runat="server" />
        <hc:HyperTabItem ID="HyperTabItem3" runat="server" />
    </hc:HyperTabStrip>
    <asp:UpdatePanel ID="UpdatePanel3" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperMultiPage ID="MP1" runat="server">
        <hc:HyperPageView ID="OptionsTab" runat="server">
            <hc:SettingsContainer ID="tblAdministrativeEmails" runat="server">
                <hc:TextSetting ID="txtDefaultSmarterLogDirText" runat="server" />
                <hc:DropDownSetting ID="lstTimeZone" runat="server" />
                <hc:CheckBoxSetting ID="chkSeoEnabled" runat="server" />
                <hc:MultiLineTextSetting ID="txtDefaultDocuments" runat="server" />
            </hc:SettingsContainer>
        </hc:HyperPageView>
        <hc:HyperPageView ID="AutoDeletionTab" runat="server">
            <hc:SettingsContainer ID="tblOptions" runat="server">
                <hc:DropDownSetting ID="lstMonthsToKeepSmStats" runat="server" />
                <hc:DropDownSetting ID="lstDefaultLogFileDays" runat="server" />
            </hc:SettingsContainer>
        </hc:HyperPageView>
        <hc:HyperPageView ID="SeoOptionsTab" runat="server">
            <uc:SiteSeoSettings ID="ucSiteSeoSettings" runat="server" />
            <uc:SiteSeoSearchEngineSettings ID="ucSiteSeoSearchEngineSettings" runat="server" />
        </hc:HyperPageView>
    </hc:HyperMultiPage>
</asp:Content>

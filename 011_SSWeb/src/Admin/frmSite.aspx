<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmSite" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="ProcServerFields" Src="~/UserControls/ProcServerFields.ascx" %>
<%@ Register TagPrefix="uc" TagName="SiteSeoSettings" Src="~/UserControls/SiteSeoSettings.ascx" %>
<%@ Register TagPrefix="uc" TagName="SiteSeoSearchEngineSettings" Src="~/UserControls/SiteSeoSearchEngineSettings.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" ResourceID="@Save" />
        <evw:MenuItem ID="btnProcessingRules" runat="server" ResourceID="@LogProcessingRules" />
        <evw:MenuItem ID="btnCancel" runat="server" ResourceID="@Cancel" />
    </evw:MenuBar>
    <hc:HyperTabStrip ID="HyperTabStrip1" runat="server" MultiPageID="MP1">
        <hc:HyperTabItem ID="HyperTabItem1" runat="server" LabelResourceID="@General" />
        <hc:HyperTabItem ID="HyperTabItem2" runat="server" LabelResourceID="@LogFiles" />
        <hc:HyperTabItem ID="HyperTabItem3" runat="server" LabelResourceID="@Processing" />
        <hc:HyperTabItem ID="HyperTabItem4" runat="server" LabelResourceID="@SEO" />
    </hc:HyperTabStrip>
    <hc:HyperMultiPage ID="MP1" runat="server">
        <hc:HyperPageView ID="GeneralTab" runat="server">
            <hc:SettingsContainer ID="scGeneral" runat="server">
                <hc:NumberSetting ID="txtSiteID" runat="server" LabelResourceID="@SiteId" RequiresValue="true" />
                <hc:TextSetting ID="txtDomainName" runat="server" LabelResourceID="@SiteName" RequiresValue="true" />
                <hc:TextSetting ID="txtDomainUrl" runat="server" LabelResourceID="@DomainUrl" />
                <hc:DropDownSetting ID="lstServer" runat="server" LabelResourceID="@Server" />
                <hc:DropDownSetting ID="lstTimeZone" runat="server" LabelResourceID="@TimeZone" />
                <hc:MultiLineTextSetting ID="txtDefaultDocuments" runat="server" LabelResourceID="~Admin.frmSite_DefaultDocuments" />
                <hc:CheckBoxSetting ID="chkLogFileEnabled" runat="server" LabelResourceID="@EnableLogFile" />
                <hc:CheckBoxSetting ID="chkSeoEnabled" runat="server" LabelResourceID="@EnableSeo" />
                <hc:CheckBoxSetting ID="chkSiteTuningEnabled" runat="server" LabelResourceID="@EnableSiteTuning" />
            </hc:SettingsContainer>
            <hc:SettingsContainer ID="scSiteAdmin" runat="server">
                <hc:TextSetting ID="txtUserName" runat="server" LabelResourceID="~Admin.frmSite_UserName" RequiresValue="true" />
                <hc:PasswordSetting ID="txtPassword" runat="server" LabelResourceID="~Admin.frmSite_Password" RequiresValue="true" />
                <hc:TextSetting ID="txtEmail" runat="server" LabelResourceID="~Admin.frmSite_Email" />
            </hc:SettingsContainer>
        </hc:HyperPageView>
        <hc:HyperPageView ID="LogFilesTab" runat="server">
            <hc:SettingsContainer ID="scLogFiles" runat="server">
                <hc:DropDownSetting ID="lstLogFormat" runat="server" LabelResourceID="@LogFormat" />
                <hc:TextSetting ID="txtSmarterLogPath" runat="server" LabelResourceID="@SmarterLogPath" RequiresValue="true" />
                <hc:DropDownSetting ID="lstMonthsToKeep" runat="server" LabelResourceID="@SmarterLogAutoDelete" />
                <hc:TextSetting ID="txtExportPath" runat="server" LabelResourceID="~Admin.frmSite_ExportDirectory" />
                <hc:TextSetting ID="txtExportUrl" runat="server" LabelResourceID="~Admin.frmSite_ExportUrl" />
            </hc:SettingsContainer>
            <evw:MenuBar ID="menuLocations" runat="server">
                <evw:MenuItem ID="btnAddLocation" runat="server" ResourceID="@Add" Value="add" />
                <evw:MenuItem ID="btnEditLocation" runat="server" ResourceID="@Edit" Value="edit" />
                <evw:MenuItem ID="btnDeleteLocation" runat="server" ResourceID="@Delete" Value="delete" />
            </evw:MenuBar>
            <hc:HyperGrid ID="gridLocations" runat="server" />
            <hc:SettingsContainer ID="scFtp" runat="server">
                <hc:CheckBoxSetting ID="chkFtpEnabled" runat="server" LabelResourceID="@LogFTP" />
                <hc:TextSetting ID="txtFtpServer" runat="server" LabelResourceID="~Admin.frmSite_FtpServer" />
                <hc:NumberSetting ID="txtFtpPort" runat="server" LabelResourceID="~Admin.frmSite_FtpPort" />
                <hc:TextSetting ID="txtFtpUsername" runat="server" LabelResourceID="~Admin.frmSite_FtpUsername" />
                <hc:PasswordSetting ID="txtFtpPassword" runat="server" LabelResourceID="~Admin.frmSite_Password" />
                <hc:TextSetting ID="txtFtpDirectory" runat="server" LabelResourceID="@Directory" />
                <hc:NumberSetting ID="txtFtpInterval" runat="server" LabelResourceID="@Interval" />
                <hc:CheckBoxSetting ID="chkFtpResume" runat="server" LabelResourceID="~Admin.frmSite_Resuming" />
            </hc:SettingsContainer>
        </hc:HyperPageView>
        <hc:HyperPageView ID="ProcessingTab" runat="server">
            <hc:SettingsContainer ID="scProcessing" runat="server">
                <hc:CheckBoxSetting ID="chkStripAfterSemicolon" runat="server" LabelResourceID="~Admin.frmSite_StripUrl" />
            </hc:SettingsContainer>
            <uc:ProcServerFields ID="ProcServerFields1" runat="server" />
        </hc:HyperPageView>
        <hc:HyperPageView ID="SeoTab" runat="server">
            <uc:SiteSeoSettings ID="ucSiteSeoSettings" runat="server" />
            <uc:SiteSeoSearchEngineSettings ID="ucSiteSeoSearchEngineSettings" runat="server" />
        </hc:HyperPageView>
    </hc:HyperMultiPage>
    <asp:LinkButton ID="lnkRefresh" runat="server" />
</asp:Content>

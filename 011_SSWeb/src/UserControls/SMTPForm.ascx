<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.SMTPForm" %>
<hc:SettingsContainer ID="EmailSettingsContainer" runat="server">
    <hc:SettingsHeader ID="DefaultEmailSetupHeader" runat="server" />
    <hc:TextSetting ID="txtFromAddress" runat="server" LabelResourceID="@FromAddress" RequiresValue="true" RequiresEmail="true" />
    <hc:TextSetting ID="txtFromFriendlyName" runat="server" />
    <hc:TextSetting ID="txtServerName" runat="server" LabelResourceID="@SmtpServer" RequiresValue="true" />
    <hc:DropDownSetting ID="ddlEncryption" runat="server" />
    <hc:NumberSetting ID="txtServerPort" runat="server" LabelResourceID="@Port" />
    <hc:CheckBoxSetting ID="chkAllowSiteOveride" runat="server" />
    <hc:CheckBoxSetting ID="chkUseSmtpAuth" runat="server" />
    <hc:TextSetting ID="txtLoginName" runat="server" />
    <hc:PasswordSetting ID="txtLoginPassword1" runat="server" />
    <hc:PasswordSetting ID="txtLoginPassword2" runat="server" />
</hc:SettingsContainer>

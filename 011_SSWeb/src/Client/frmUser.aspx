<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmUser" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
        <evw:MenuItem ID="btnShowPassword" runat="server" />
        <evw:MenuItem ID="btnCancel" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel3" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperTabStrip ID="HyperTabStrip1" runat="server">
        <hc:HyperTabItem ID="HyperTabItem1" runat="server" />
        <hc:HyperTabItem ID="HyperTabItem2" runat="server" />
    </hc:HyperTabStrip>
    <asp:UpdatePanel ID="UpdatePanel5" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperMultiPage ID="MP1" runat="server">
        <hc:HyperPageView ID="UserTab" runat="server" />
        <hc:HyperPageView ID="ReportOptionsTab" runat="server" />
    </hc:HyperMultiPage>
    <hc:TextSetting ID="txtUserName" runat="server" />
    <hc:TextSetting ID="txtEmailAddress" runat="server" />
    <hc:PasswordSetting ID="txtCurrentPassword" runat="server" />
    <hc:PasswordSetting ID="txtNewPassword" runat="server" />
    <hc:PasswordSetting ID="txtNewPasswordConfirmed" runat="server" />
    <hc:CheckBoxSetting ID="chkDomainAdmin" runat="server" />
    <hc:DropDownSetting ID="lstSkins" runat="server" />
    <hc:DropDownSetting ID="lstDefaultDateRange" runat="server" />
    <hc:DropDownSetting ID="lstDefaultRows" runat="server" />
    <hc:DropDownSetting ID="lstSeoReportCharts" runat="server" />
    <hc:CheckBoxSetting ID="chkResolveIps" runat="server" />
    <hc:CheckBoxSetting ID="chkShowPercentages" runat="server" />
    <hc:CheckBoxSetting ID="chkAutoGenerate" runat="server" />
</asp:Content>

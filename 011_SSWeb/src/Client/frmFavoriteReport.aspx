<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmFavoriteReport" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <hc:SettingsContainer ID="tblReportItem" runat="server">
        <hc:DropDownSetting ID="ddReport" runat="server" AutoPostBack="true" />
        <hc:TextSetting ID="lblReportItem" runat="server" />
        <hc:TextSetting ID="txtName" runat="server" />
        <hc:DropDownSetting ID="lstDateRange" runat="server" />
        <hc:DropDownSetting ID="lstRows" runat="server" />
        <hc:DropDownSetting ID="lstSort" runat="server" />
        <hc:DropDownSetting ID="lstChart" runat="server" />
        <hc:DropDownSetting ID="lstValue1" runat="server" />
        <hc:DropDownSetting ID="lstValue2" runat="server" />
        <hc:DropDownSetting ID="lstGroupBy" runat="server" />
        <hc:DropDownSetting ID="lstFilterSet" runat="server" />
        <hc:DropDownSetting ID="lstSpiderFilter" runat="server" />
        <hc:DropDownSetting ID="lstSeoCollection" runat="server" />
        <hc:DropDownSetting ID="lstSeoSearchEngine" runat="server" />
        <hc:DropDownSetting ID="lstSeoCompetitor" runat="server" />
        <hc:DropDownSetting ID="lstSeoKeyword" runat="server" />
    </hc:SettingsContainer>
    <hc:SettingsContainer ID="tblInteractive" runat="server">
        <hc:TextSetting ID="txtName_Int" runat="server" />
        <hc:DropDownSetting ID="lstInteractiveQuestions" runat="server" />
        <hc:TextSetting ID="txtResourceURL" runat="server" />
        <hc:DropDownSetting ID="lstRows_Int" runat="server" />
        <hc:DropDownSetting ID="lstDateRange_Int" runat="server" />
        <hc:DropDownSetting ID="lstFilterSet_Int" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

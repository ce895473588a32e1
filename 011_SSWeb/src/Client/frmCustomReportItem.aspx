<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmCustomReportItem" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" ResourceIDGlobal="@Save" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ResourceIDGlobal="@Cancel" />
    <hc:SettingsContainer ID="SettingsContainer1" runat="server">
        <hc:DropDownSetting ID="ddReport" runat="server" LabelResourceID="@ReportItem" />
        <hc:TextSetting ID="txtName" runat="server" LabelResourceID="@Name" />
        <hc:DropDownSetting ID="lstDateRange" runat="server" LabelResourceID="@DateRange" />
        <hc:DropDownSetting ID="lstRows" runat="server" LabelResourceID="@Rows" />
        <hc:DropDownSetting ID="lstFilterSet" runat="server" LabelResourceID="@FilterSet" />
    </hc:SettingsContainer>
</asp:Content>

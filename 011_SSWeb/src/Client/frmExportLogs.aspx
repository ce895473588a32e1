<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmExportLogs" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnExport" runat="server" />
        <evw:MenuItem ID="btnStopExport" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="pnlUpdate" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <evw:DateSetting ID="startDateRange" runat="server" />
    <evw:DateSetting ID="endDateRange" runat="server" />
    <hc:TextSetting ID="txtStartDate" runat="server" />
    <hc:TextSetting ID="txtEndDate" runat="server" />
    <hc:DropDownSetting ID="lstLogType" runat="server" />
    <hc:TextSetting ID="lblLogType" runat="server" />
    <hc:TextSetting ID="lblStatus" runat="server" />
    <hc:ExtensibleSetting ID="ESdownloadPanel" runat="server">
        <asp:Button ID="BtnDownloadExport" runat="server" />
        <asp:Label ID="lblDownloadFileName" runat="server" />
    </hc:ExtensibleSetting>
    <asp:Timer ID="tmrRefreshPage" runat="server" />
</asp:Content>

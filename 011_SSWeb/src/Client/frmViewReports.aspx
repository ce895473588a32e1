<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmViewReports" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="ReportSettingsBar" Src="~/UserControls/ReportSettingsBar.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="BPH" runat="server">
    <evw:MenuBar ID="menuTasks" runat="server">
        <evw:MenuItem ID="btnGenerate" runat="server" />
        <evw:MenuItem ID="mnuTasks" runat="server">
            <evw:MenuItem ID="btnAddToFavorites" runat="server" />
            <evw:MenuItem ID="mnuExport" runat="server">
                <evw:MenuItem ID="mnuExportCsv" runat="server" />
                <evw:MenuItem ID="mnuExportPdf" runat="server" />
                <evw:MenuItem ID="mnuExportJson" runat="server" Text="JSON" />
            </evw:MenuItem>
            <evw:MenuItem ID="mnuPrint" runat="server" />
            <evw:MenuItem ID="mnuEmail" runat="server" />
        </evw:MenuItem>
    </evw:MenuBar>
</asp:Content>
<asp:Content ID="Content2" ContentPlaceHolderID="FPH" runat="server">
    <uc:ReportSettingsBar ID="ReportSettingsBar1" runat="server" />
</asp:Content>
<asp:Content ID="Content3" ContentPlaceHolderID="MPH" runat="server">
    <asp:Literal ID="txtRenderedReport" runat="server" EnableViewState="false" />
</asp:Content>

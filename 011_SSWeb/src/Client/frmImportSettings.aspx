<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmImportSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" ResourceID="@Save" />
    </evw:MenuBar>
    <evw:MenuBar ID="menuFilters" runat="server">
        <evw:MenuItem ID="btnAddFilter" runat="server" ResourceID="@Add" Value="add" />
        <evw:MenuItem ID="btnEditFilter" runat="server" ResourceID="@Edit" Value="edit" />
        <evw:MenuItem ID="btnDeleteFilter" runat="server" ResourceID="@Delete" Value="delete" />
    </evw:MenuBar>
    <hc:HyperGrid ID="gridFilters" runat="server" />
    <evw:MenuBar ID="menuDynamicPages" runat="server">
        <evw:MenuItem ID="btnAddDynamicPage" runat="server" ResourceID="@Add" Value="add" />
        <evw:MenuItem ID="btnEditDynamicPage" runat="server" ResourceID="@Edit" Value="edit" />
        <evw:MenuItem ID="btnDeleteDynamicPage" runat="server" ResourceID="@Delete" Value="delete" />
    </evw:MenuBar>
    <hc:HyperGrid ID="gridDynamicPages" runat="server" />
    <hc:SettingsContainer ID="scQueryStrings" runat="server">
        <hc:MultiLineTextSetting ID="txtRandomQuerystrings" runat="server" LabelResourceID="~Client.frmImportSettings_QueryStringItemsToIgnore" RightLabelResourceID="~Client.frmImportSettings_QueryStringBoxInstructions" />
    </hc:SettingsContainer>
    <asp:LinkButton ID="lnkRefresh" runat="server" />
</asp:Content>

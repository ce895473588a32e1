<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmServer" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="ImportingServerFields" Src="~/UserControls/ImportingServerFields.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
        <evw:MenuItem ID="btnCancel" runat="server" ClientSideCommand="ClosePopup()" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperTabStrip ID="HyperTabStrip1" runat="server">
        <hc:HyperTabItem ID="HyperTabItem1" runat="server" />
        <hc:HyperTabItem ID="HyperTabItem2" runat="server" />
    </hc:HyperTabStrip>
    <asp:UpdatePanel ID="UpdatePanel5" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperMultiPage ID="MP1" runat="server">
        <hc:HyperPageView ID="OptionsTab" runat="server">
            <hc:SettingsContainer ID="tblContent" runat="server">
                <hc:NumberSetting ID="txtServerId" runat="server" />
                <hc:IPSetting ID="txtServerIp" runat="server" />
                <hc:TextSetting ID="txtServerName" runat="server" />
            </hc:SettingsContainer>
        </hc:HyperPageView>
        <hc:HyperPageView ID="ImportingTab" runat="server">
            <uc:ImportingServerFields ID="ImportingServerFields1" runat="server" />
        </hc:HyperPageView>
    </hc:HyperMultiPage>
</asp:Content>

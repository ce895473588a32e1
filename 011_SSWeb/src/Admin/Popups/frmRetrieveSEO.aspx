<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmRetrieveSEO" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnOk" runat="server" />
    <hc:SettingsContainer runat="server">
        <hc:TextSetting ID="lblRetrieveSeo" runat="server" />
    </hc:SettingsContainer>
</asp:Content>

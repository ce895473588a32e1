<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Popups.frmImpersonateUser" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnCancel" runat="server" ResourceIDGlobal="@Cancel" ClientSideScriptOnClick="ClosePopup(); return false;" />
    <ev:ButtonBarIcon ID="btnOk" runat="server" ResourceIDGlobal="@OK" />
    <hc:SettingsContainer ID="scUser" runat="server">
        <hc:TextSetting ID="txtUserName" runat="server" LabelResourceID="@UserName" RequiresValue="true" />
    </hc:SettingsContainer>
</asp:Content>

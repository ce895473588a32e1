<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.Defaults.frmServerDefaults" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="ImportingServerFields" Src="~/UserControls/ImportingServerFields.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
    </evw:MenuBar>
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <uc:ImportingServerFields ID="ImportingServerFields1" runat="server" />
</asp:Content>

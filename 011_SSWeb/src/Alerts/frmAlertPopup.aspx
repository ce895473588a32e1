<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Alerts.frmAlertPopup" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuReminder" runat="server">
        <evw:MenuItem ID="btnDismiss" runat="server" />
        <evw:MenuItem ID="btnDismissAll" runat="server" />
        <evw:MenuItem ID="menuSnooze" runat="server" />
    </evw:MenuBar>
    <evw:MenuContext ID="contextSnooze" runat="server" />
    <evw:MenuContext ID="contextSystem" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperTabStrip ID="TabStrip" runat="server">
        <hc:HyperTabItem ID="tabSystem" runat="server" />
        <hc:HyperTabItem ID="tabSnoozed" runat="server" />
    </hc:HyperTabStrip>
    <asp:UpdatePanel ID="Up3" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGridSystem" runat="server" />
    <hc:HyperGrid ID="HyperGridSnoozed" runat="server" />
    <asp:Label ID="lblInfoSystem" runat="server" />
    <asp:Label ID="lblInfoSnoozed" runat="server" />
</asp:Content>

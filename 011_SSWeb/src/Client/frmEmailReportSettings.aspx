<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmEmailReportSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="uc" TagName="SMTPForm" Src="~/UserControls/SMTPForm.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <evw:MenuBar ID="menuItems" runat="server">
        <evw:MenuItem ID="btnSave" runat="server" />
        <evw:MenuItem ID="btnTest" runat="server" />
    </evw:MenuBar>
    <asp:Literal ID="lblDefaultMessage" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <uc:SMTPForm ID="SMTP" runat="server" />
</asp:Content>

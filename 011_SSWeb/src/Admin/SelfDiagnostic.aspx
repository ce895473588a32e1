<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmSelfDiagnostic" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Label ID="Results" runat="server" />
    <asp:Panel ID="NoFrameworkPanel" runat="server" />
</asp:Content>

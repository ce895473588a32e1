<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Alerts.frmAlertAction" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
    <asp:DropDownList ID="ddAction" runat="server" />
    <asp:Table ID="ActionsTable" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel8" runat="server" />
    <asp:DropDownList ID="ddlFrequency" runat="server" />
    <table id="VariablesTable" runat="server"></table>
    <ev:GlobalizedLabel ID="GlobalizedLabel2" runat="server" />
    <asp:Literal ID="litVariables" runat="server" />
</asp:Content>

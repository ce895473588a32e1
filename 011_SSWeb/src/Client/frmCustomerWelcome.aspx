<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Client.frmCustomerWelcome" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Literal ID="Report1" runat="server" />
    <asp:Literal ID="Report2" runat="server" />
    <asp:Literal ID="Report3" runat="server" />
    <asp:Literal ID="Report4" runat="server" />
    <asp:Literal ID="Report5" runat="server" />
    <table id="MainTable" runat="server"></table>
    <table id="ReportRow1" runat="server"></table>
    <table id="ReportRow4" runat="server"></table>
    <table id="ReportRow3" runat="server"></table>
    <table id="ReportRow2" runat="server"></table>
    <table id="ReportRow5" runat="server"></table>
    <table id="ReportRow6" runat="server"></table>
    <asp:Literal ID="Report6" runat="server" />
</asp:Content>

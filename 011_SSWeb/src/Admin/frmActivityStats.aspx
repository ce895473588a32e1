<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmActivityStats" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:Label ID="lblResultsTable" runat="server" />
    <ev:CalendarControl ID="cal" runat="server" />
    <ev:PopupCalendar ID="calStartDate" runat="server" />
    <ev:PopupCalendar ID="calEndDate" runat="server" />
    <asp:Label ID="lblRows" runat="server" />
    <asp:DropDownList ID="lstRows" runat="server" />
    <asp:Label ID="Label1" runat="server" />
    <asp:DropDownList ID="lstOrderBy" runat="server" />
    <asp:LinkButton ID="btnGetReport" runat="server" Text="btnGetReport" />
    <asp:Label ID="PrintButtonLabel" runat="server" />
    <table id="tblDate" runat="server"><tr><td></td></tr></table>
    <table><tr id="OrderByRow" runat="server"><td></td></tr></table>
</asp:Content>

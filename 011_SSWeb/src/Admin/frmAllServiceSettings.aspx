<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmAllServiceSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <asp:TextBox ID="txtAllDefaultSessionTimeOut" runat="server" />
    <asp:TextBox ID="txtAllDefaultMaxSessionsTrackedPerSite" runat="server" />
    <asp:TextBox ID="txtAllLogReaderTimeSlice" runat="server" />
    <asp:TextBox ID="txtAllLogReaderThreads" runat="server" />
    <asp:DropDownList ID="lstAllWorkerThreadPriority" runat="server" />
    <asp:TextBox ID="txtAllWorkerRowsBeforeSleep" runat="server" />
    <asp:TextBox ID="txtAllWorkerSleepTime" runat="server" />
    <asp:TextBox ID="txtAllDebugLevel" runat="server" />
    <asp:Literal ID="lblTable" runat="server" />
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <asp:Button ID="SetAllButton" runat="server" />
    <table><tr id="TopRow" runat="server"><td></td></tr></table>
    <skin:SkinTextImageButton ID="SaveButton" runat="server" />
    <skin:SkinTextImageButton ID="Refresh" runat="server" />
</asp:Content>

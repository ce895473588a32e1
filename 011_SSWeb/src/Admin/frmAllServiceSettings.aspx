<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmAllServiceSettings" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <table>
        <tr><th><ev:GlobalizedLabel ID="ServerName" runat="server" /></th><th><ev:GlobalizedLabel ID="DefaultSessionTimeout" runat="server" /></th>
            <th><ev:GlobalizedLabel ID="DefaultMaxSessionsTrackedPerSite" runat="server" /></th><th><ev:GlobalizedLabel ID="LogReaderTimeSlice" runat="server" /></th>
            <th><ev:GlobalizedLabel ID="LogReaderThreads" runat="server" /></th><th><ev:GlobalizedLabel ID="Priority" runat="server" /></th>
            <th><ev:GlobalizedLabel ID="WorkerRowsBeforeSleep" runat="server" /></th><th><ev:GlobalizedLabel ID="WorkerSleepTime" runat="server" /></th>
            <th><ev:GlobalizedLabel ID="DebugLevel" runat="server" /></th></tr>
        <tr id="TopRow" runat="server"><td><asp:Button ID="SetAllButton" runat="server" Text="SetAllButton" /></td>
            <td><asp:TextBox ID="txtAllDefaultSessionTimeOut" runat="server" /></td><td><asp:TextBox ID="txtAllDefaultMaxSessionsTrackedPerSite" runat="server" /></td>
            <td><asp:TextBox ID="txtAllLogReaderTimeSlice" runat="server" /></td><td><asp:TextBox ID="txtAllLogReaderThreads" runat="server" /></td>
            <td><asp:DropDownList ID="lstAllWorkerThreadPriority" runat="server" /></td><td><asp:TextBox ID="txtAllWorkerRowsBeforeSleep" runat="server" /></td>
            <td><asp:TextBox ID="txtAllWorkerSleepTime" runat="server" /></td><td><asp:TextBox ID="txtAllDebugLevel" runat="server" /></td></tr>
        <asp:Literal ID="lblTable" runat="server" />
    </table>
    <skin:SkinTextImageButton ID="SaveButton" runat="server" />
    <skin:SkinTextImageButton ID="Refresh" runat="server" />
</asp:Content>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmExportMyLogs" %>
<%@ Register TagPrefix="alsaro" Namespace="ALSARO.WebControls.Navigation" Assembly="ALSARO.WebControls.Navigation" %>
<%@ Register TagPrefix="uc" TagName="CalendarDropDown" Src="~/Components/CalendarDropDown.ascx" %>
<!DOCTYPE html>
<html>
<head><title><%= ApplicationTitleString %></title>
</head>
<body>
<form id="Form1" runat="server">
<div class="titletext"><%= Title %></div>
<div class="tiptext"><%= TipText %></div>
<div class="tiptextsuccess"><%= ResultSuccess %></div>
<div class="tiptextfailure"><%= ResultFailure %></div>
<div class="errortext"><%= ErrorText %></div>
<div><alsaro:ASPnetMenu id="WinXpMenu" runat="server" /></div>
<div><asp:Label id="lblDateStart" runat="server" /></div>
<div><asp:Panel id="RefreshPanel" runat="server" /></div>
<div><asp:Label id="lblDateEnd" runat="server" /></div>
<div><asp:Label id="Label1" runat="server" /></div>
<div><asp:DropDownList id="LogType" runat="server" /></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
<div><asp:LinkButton id="btnGo" runat="server" Text="Go" /></div>
<div><asp:LinkButton id="btnCancel" runat="server" Text="Cancel" /></div>
<div><asp:Label id="FileSavedLabel" runat="server" /></div>
<div><uc:CalendarDropDown id="calStartDate" runat="server" /></div>
<div><uc:CalendarDropDown id="calEndDate" runat="server" /></div>
</form>
</body>
</html>

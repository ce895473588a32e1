<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmViewReports" %>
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
<div><asp:Label id="lblRows" runat="server" /></div>
<div><asp:DropDownList id="lstRows" runat="server" /></div>
<div><asp:Panel id="pnlDate" runat="server" /></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
<div><asp:LinkButton id="btnGetReport" runat="server" Text="Get Report" /></div>
<div><asp:Label id="lblResultsTable" runat="server" /></div>
<div><uc:CalendarDropDown id="calStartDate" runat="server" /></div>
<div><asp:Label id="PrintButtonLabel" runat="server" /></div>
<div><uc:CalendarDropDown id="calEndDate" runat="server" /></div>
</form>
</body>
</html>

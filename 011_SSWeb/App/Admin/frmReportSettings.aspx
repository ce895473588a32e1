<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmReportSettings" %>
<%@ Register TagPrefix="alsaro" Namespace="ALSARO.WebControls.Navigation" Assembly="ALSARO.WebControls.Navigation" %>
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
<div><asp:TextBox id="txtRowsOption" runat="server" /></div>
<div><asp:ListBox id="lstRowOptions" runat="server" /></div>
<div><asp:ImageButton id="btnDown" runat="server" AlternateText="Down" /></div>
<div><asp:DropDownList id="lstDefaultCustomReportDayRange" runat="server" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:ImageButton id="btnUp" runat="server" AlternateText="Up" /></div>
<div><asp:LinkButton id="btnRowsOptionAdd" runat="server" Text="Rows Option Add" /></div>
<div><asp:LinkButton id="btnRowsOptionRemove" runat="server" Text="Rows Option Remove" /></div>
<div><asp:DropDownList id="lstDefaultStandardReportDayRange" runat="server" /></div>
<div><asp:DropDownList id="lstCustReportItemLimit" runat="server" /></div>
<div><asp:DropDownList id="lstMaxDNSThreads" runat="server" /></div>
<div><asp:DropDownList id="lstMaxRowsDns" runat="server" /></div>
</form>
</body>
</html>

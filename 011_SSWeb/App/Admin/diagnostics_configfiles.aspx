<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmDiagnosticsConfigFiles" %>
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
<div><asp:Label id="ResultsLabel" runat="server" /></div>
<div><asp:LinkButton id="RefreshButton" runat="server" Text="Refresh Button" /></div>
<div><asp:Panel id="RefreshPanel" runat="server" /></div>
<div><asp:CheckBox id="CheckXML" runat="server" /></div>
<div><asp:CheckBox id="CheckSiteHistory" runat="server" /></div>
<div><asp:CheckBox id="CheckZipFiles" runat="server" /></div>
<div><table><tr id="optionsRow" runat="server"><td></td></tr></table></div>
<div><asp:LinkButton id="CheckNowButton" runat="server" Text="Check Now Button" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmVersionInfo" %>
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
<div><asp:ImageButton id="btnRun" runat="server" AlternateText="Run" /></div>
<div><alsaro:ASPnetMenu id="WinXpMenu" runat="server" /></div>
<div><asp:DataGrid id="dgResults" runat="server" /></div>
<div><asp:LinkButton id="btnRefresh" runat="server" Text="Refresh" /></div>
<div><asp:LinkButton id="btnDeploy" runat="server" Text="Deploy" /></div>
</form>
</body>
</html>

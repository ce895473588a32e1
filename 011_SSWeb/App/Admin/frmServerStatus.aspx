<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmServerStatus" %>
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
<div><asp:LinkButton id="btnBack" runat="server" Text="Back" /></div>
<div><asp:DataGrid id="dgResults" runat="server" /></div>
<div><asp:LinkButton id="btnRestartService" runat="server" Text="Restart Service" /></div>
<div><asp:LinkButton id="btnRefresh" runat="server" Text="Refresh" /></div>
<div><asp:LinkButton id="btnSendReports" runat="server" Text="Send Reports" /></div>
<div><asp:LinkButton id="btnReProcess" runat="server" Text="Re Process" /></div>
<div><asp:LinkButton id="btnReImport" runat="server" Text="Re Import" /></div>
<div><asp:Label id="Label3" runat="server" /></div>
<div><asp:DropDownList id="lstRows" runat="server" AutoPostBack="true" /></div>
</form>
</body>
</html>

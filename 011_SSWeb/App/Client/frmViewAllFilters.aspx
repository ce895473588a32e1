<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmViewAllFilters" %>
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
<div><asp:Label id="lblAltMenu" runat="server" /></div>
<div><asp:LinkButton id="btnBack" runat="server" Text="Back" /></div>
<div><asp:Label id="lblResults" runat="server" /></div>
</form>
</body>
</html>

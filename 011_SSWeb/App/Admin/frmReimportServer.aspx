<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmReimportServer" %>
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
<div><asp:Label id="lblUserName" runat="server" /></div>
<div><asp:Label id="lblSiteName" runat="server" /></div>
<div><asp:Label id="lblFName" runat="server" /></div>
<div><asp:LinkButton id="btnYes" runat="server" Text="Yes" /></div>
<div><asp:LinkButton id="btnNo" runat="server" Text="No" /></div>
<div><asp:Label id="lblServerID" runat="server" /></div>
</form>
</body>
</html>

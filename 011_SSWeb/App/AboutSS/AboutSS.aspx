<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.AboutSS" %>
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
<div><asp:Image id="imgAbout" runat="server" AlternateText="RalveLia" /></div>
<div><asp:Label id="lblVersion" runat="server"><%= ApplicationFriendlyName %> v.<%= ApplicationFullVersion %></asp:Label></div>
</form>
</body>
</html>

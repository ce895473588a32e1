<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmVersionChange" %>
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
<div><asp:Label id="NoDeployText" runat="server" /></div>
<div><asp:Panel id="Panel1" runat="server" /></div>
<div><asp:Panel id="Panel2" runat="server" /></div>
<div><asp:ListBox id="VersionList" runat="server" /></div>
<div><asp:DataGrid id="SelectGrid" runat="server" /></div>
<div><asp:Label id="Label1" runat="server" /></div>
<div><asp:Label id="Label2" runat="server" /></div>
<div><asp:HyperLink id="hyper1" runat="server" Text="hyper1" /></div>
<div><asp:Label id="ServiceVersion1" runat="server" /></div>
<div><asp:Label id="ServiceVersion2" runat="server" /></div>
<div><asp:LinkButton id="BackButton" runat="server" Text="Back Button" /></div>
<div><asp:LinkButton id="GoButton" runat="server" Text="Go Button" /></div>
<div><asp:LinkButton id="NextButton" runat="server" Text="Next Button" /></div>
<div><asp:Panel id="Panel3" runat="server" /></div>
</form>
</body>
</html>

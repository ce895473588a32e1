<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmDeleteSite" %>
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
<div><asp:ImageButton id="btnDelete" runat="server" AlternateText="Delete" /></div>
<div><asp:Label id="lblUserName" runat="server" /></div>
<div><asp:Label id="lblSiteName" runat="server" /></div>
<div><asp:Label id="Label6" runat="server" /></div>
<div><asp:Label id="lblSiteID" runat="server" /></div>
<div><asp:CheckBox id="RemoveFilesBox" runat="server" /></div>
<div><asp:LinkButton id="btnYes" runat="server" Text="Yes" /></div>
<div><asp:LinkButton id="btnNo" runat="server" Text="No" /></div>
<div><asp:ImageButton id="btnCancel" runat="server" AlternateText="Cancel" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmEmailThisReport" %>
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
<div><asp:Label id="Label1" runat="server" /></div>
<div><asp:Label id="Label2" runat="server" /></div>
<div><asp:TextBox id="txtEmail1" runat="server" /></div>
<div><asp:TextBox id="txtEmail2" runat="server" /></div>
<div><asp:TextBox id="txtEmail3" runat="server" /></div>
<div><asp:Label id="lblTip" runat="server" /></div>
<div><asp:Label id="lblError" runat="server" /></div>
<div><asp:LinkButton id="btnSendReport" runat="server" Text="Send Report" /></div>
<div><asp:Label id="Label3" runat="server" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.login" %>
<!DOCTYPE html>
<html>
<head><title><%= ApplicationTitleString %></title></head>
<body>
<form id="Form1" runat="server">
<div class="errortext"><%= ErrorText %></div>
<div>Site (empty for the administrator): <asp:TextBox id="txtSite" runat="server" /></div>
<div>User name: <asp:TextBox id="txtUserName" runat="server" /></div>
<div>Password: <asp:TextBox id="txtPassword" runat="server" TextMode="Password" /></div>
<div><asp:Button id="btnLogin" runat="server" Text="Sign in" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmAddEditServer" %>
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
<div><asp:Label id="lblServerID" runat="server" /></div>
<div><asp:TextBox id="txtServerID" runat="server" /></div>
<div><asp:Label id="Label4" runat="server" /></div>
<div><asp:TextBox id="txtServerIP" runat="server" /></div>
<div><asp:Label id="lblFName" runat="server" /></div>
<div><asp:LinkButton id="btnCancel" runat="server" Text="Cancel" /></div>
<div><asp:LinkButton id="btnAdd" runat="server" Text="Add" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:LinkButton id="AutoGenerateButton" runat="server" Text="Auto Generate Button" /></div>
<div><asp:TextBox id="txtServerName" runat="server" /></div>
</form>
</body>
</html>

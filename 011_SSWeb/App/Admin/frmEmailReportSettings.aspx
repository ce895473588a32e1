<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmEmailReportSettings" %>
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
<div><asp:DropDownList id="lstSendInterval" runat="server" /></div>
<div><asp:DropDownList id="lstSleepTime" runat="server" /></div>
<div><asp:RadioButtonList id="rblSendOverTime" runat="server" /></div>
<div><asp:RadioButtonList id="rblSendErrors" runat="server" /></div>
<div><asp:TextBox id="txtDefaultSMTPServer" runat="server" /></div>
<div><asp:TextBox id="txtFromEmailAddress" runat="server" /></div>
<div><asp:DropDownList id="lstMaxRows" runat="server" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:Panel id="Panel2" runat="server" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmGeneralSettings" %>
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
<div><asp:TextBox id="txtAdminUsername" runat="server" /></div>
<div><asp:DropDownList id="lstMonthsToKeepSmStats" runat="server" /></div>
<div><asp:TextBox id="txtAdminPassword" runat="server" /></div>
<div><asp:DropDownList id="lstDefaultLogFileDays" runat="server" /></div>
<div><asp:TextBox id="txtProblemsEmailAddress" runat="server" /></div>
<div><asp:TextBox id="txtProblemsMailServer" runat="server" /></div>
<div><asp:Label id="lblConfirmations" runat="server" /></div>
<div><asp:LinkButton id="btnConfirm" runat="server" Text="Confirm" /></div>
<div><asp:Panel id="pnlConfirmations" runat="server" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:LinkButton id="btnConfirmNo" runat="server" Text="Confirm No" /></div>
<div><asp:RadioButtonList id="rbSendProblems" runat="server" /></div>
<div><asp:DropDownList id="defaultSkin" runat="server" /></div>
<div><asp:CheckBox id="allowSkinSettingForDomains" runat="server" /></div>
<div><asp:CheckBox id="AllowMarketing" runat="server" /></div>
<div><asp:TextBox id="DefaultSmarterLogDirText" runat="server" /></div>
<div><table><tr id="somerow" runat="server"><td></td></tr></table></div>
<div><asp:CheckBox id="EnableSidebarHelp" runat="server" /></div>
<div><asp:Panel id="pnlMain" runat="server" /></div>
</form>
</body>
</html>

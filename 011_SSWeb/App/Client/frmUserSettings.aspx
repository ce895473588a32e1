<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmMySettings" %>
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
<div><asp:Label id="lblUser" runat="server" /></div>
<div><asp:TextBox id="txtUserName" runat="server" /></div>
<div><asp:Label id="Label1" runat="server" /></div>
<div><asp:Label id="lblPassword" runat="server" /></div>
<div><asp:TextBox id="txtPassword" runat="server" /></div>
<div><asp:Label id="lblFName" runat="server" /></div>
<div><asp:TextBox id="txtFName" runat="server" /></div>
<div><asp:Label id="lblLName" runat="server" /></div>
<div><asp:TextBox id="txtLName" runat="server" /></div>
<div><asp:Label id="lblSecurityLevel" runat="server" /></div>
<div><asp:DropDownList id="lstSecLevel" runat="server" /></div>
<div><asp:Label id="lblDateRange" runat="server" /></div>
<div><asp:DropDownList id="lstDateRange" runat="server" /></div>
<div><asp:Label id="lblDefaultRows" runat="server" /></div>
<div><asp:DropDownList id="lstRows" runat="server" /></div>
<div><asp:Label id="lblShowCharts" runat="server" /></div>
<div><asp:CheckBox id="chkShowCharts" runat="server" /></div>
<div><asp:Label id="Label2" runat="server" /></div>
<div><asp:CheckBox id="chkResolveIPs" runat="server" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:Label id="Label3" runat="server" /></div>
<div><asp:CheckBox id="chkGenReports" runat="server" /></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
</form>
</body>
</html>

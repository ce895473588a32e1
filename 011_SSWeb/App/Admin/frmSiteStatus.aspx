<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmSiteStatus" %>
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
<div><asp:Label id="lblServiceStatus" runat="server" /></div>
<div><asp:LinkButton id="btnBack" runat="server" Text="Back" /></div>
<div><asp:LinkButton id="btnSendReports" runat="server" Text="Send Reports" /></div>
<div><asp:LinkButton id="btnReImport" runat="server" Text="Re Import" /></div>
<div><asp:LinkButton id="btnReProcess" runat="server" Text="Re Process" /></div>
<div><asp:LinkButton id="btnMove2" runat="server" Text="Move2" /></div>
<div><asp:Label id="ServerLabel" runat="server" /></div>
<div><asp:DropDownList id="NewStatusDropDown" runat="server" /></div>
<div><asp:LinkButton id="UpdateStatusButton" runat="server" Text="Update Status Button" /></div>
<div><asp:Label id="CurrentAction" runat="server" /></div>
<div><asp:Label id="ErrorList" runat="server" /></div>
<div><asp:LinkButton id="RefreshButton" runat="server" Text="Refresh Button" /></div>
<div><asp:DataGrid id="dgResults" runat="server" /></div>
</form>
</body>
</html>

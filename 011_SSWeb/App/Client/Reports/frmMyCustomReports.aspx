<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmMyCustomReports" %>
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
<div><asp:Label id="lblReportName" runat="server" /></div>
<div><asp:TextBox id="txtReportName" runat="server" /></div>
<div><asp:Label id="lblRptName" runat="server" /></div>
<div><asp:ListBox id="lbReportItems" runat="server" /></div>
<div><asp:ListBox id="lbAddedItems" runat="server" /></div>
<div><asp:ImageButton id="btnDown" runat="server" AlternateText="Down" /></div>
<div><asp:ImageButton id="btnUp" runat="server" AlternateText="Up" /></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
<div><asp:LinkButton id="btnGo" runat="server" Text="Go" /></div>
<div><asp:LinkButton id="btnAddReport" runat="server" Text="Add Report" /></div>
<div><asp:LinkButton id="btnDelete" runat="server" Text="Delete" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:LinkButton id="btnBack" runat="server" Text="Back" /></div>
<div><asp:ImageButton id="btnAdd" runat="server" AlternateText="Add" /></div>
<div><asp:Label id="lblReportItems" runat="server" /></div>
<div><asp:Label id="lblAddedItems" runat="server" /></div>
<div><asp:ListBox id="lstReport" runat="server" /></div>
<div><asp:ImageButton id="btnRemove" runat="server" AlternateText="Remove" /></div>
<div><table><tr id="pnlStartRow1" runat="server"><td></td></tr></table></div>
<div><table><tr id="pnlStartRow2" runat="server"><td></td></tr></table></div>
<div><table><tr id="pnlConfigRow1" runat="server"><td></td></tr></table></div>
<div><asp:Label id="lblItemCount" runat="server" /></div>
</form>
</body>
</html>

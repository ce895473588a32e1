<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmMyGlobalFilters" %>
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
<div><asp:Label id="lblField" runat="server" /></div>
<div><asp:DropDownList id="lstField" runat="server" /></div>
<div><asp:Panel id="pnlFieldsFilters" runat="server" /></div>
<div><asp:ListBox id="lbFilters" runat="server" /></div>
<div><asp:Panel id="pnlReport" runat="server" /></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:LinkButton id="btnCancel" runat="server" Text="Cancel" /></div>
<div><asp:LinkButton id="btnAdd" runat="server" Text="Add" /></div>
<div><asp:LinkButton id="btnEdit" runat="server" Text="Edit" /></div>
<div><asp:LinkButton id="btnDelete" runat="server" Text="Delete" /></div>
<div><asp:DropDownList id="lstFilterType" runat="server" /></div>
<div><asp:Label id="lblFilterType" runat="server" /></div>
<div><asp:Label id="lblFilter" runat="server" /></div>
<div><asp:TextBox id="txtFilter" runat="server" /></div>
<div><asp:LinkButton id="btnViewAllFilters" runat="server" Text="View All Filters" /></div>
</form>
</body>
</html>

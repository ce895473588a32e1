<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmPopupCalendar" %>
<!DOCTYPE html>
<html>
<head><title>frmPopupCalendar</title>
<script type="text/javascript">
// formloc names the opener's field as "FormName.FieldName".
function set_opener(value) {
  var loc = (new URLSearchParams(window.location.search).get("formloc") || "").split(".");
  if (window.opener && loc.length == 2) { var f = window.opener.document.forms[loc[0]]; if (f && f.elements[loc[1]]) f.elements[loc[1]].value = value; }
  window.close();
}
function close_form_ok(value) { set_opener(value); }
function close_calendar(value) { set_opener(value); }
function close_form_cancel() { window.close(); }
</script>
</head>
<body>
<form id="Form1" runat="server">
<div><asp:Label id="lblPrevMonth" runat="server" /> <asp:Label id="Label1" runat="server" /> <asp:Label id="Label2" runat="server" /> <asp:Label id="lblNextMonth" runat="server" /></div>
<div><asp:Table id="Table3" runat="server"><asp:TableRow><asp:TableCell>S</asp:TableCell><asp:TableCell>M</asp:TableCell><asp:TableCell>T</asp:TableCell><asp:TableCell>W</asp:TableCell><asp:TableCell>T</asp:TableCell><asp:TableCell>F</asp:TableCell><asp:TableCell>S</asp:TableCell></asp:TableRow></asp:Table></div>
<div><asp:Table id="Table2" runat="server"><asp:TableRow><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /></asp:TableRow><asp:TableRow><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /></asp:TableRow><asp:TableRow><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /></asp:TableRow><asp:TableRow><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /></asp:TableRow><asp:TableRow><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /></asp:TableRow><asp:TableRow><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /><asp:TableCell /></asp:TableRow></asp:Table></div>
</form>
</body>
</html>

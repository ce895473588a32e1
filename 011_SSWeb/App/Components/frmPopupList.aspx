<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmPopupList" %>
<!DOCTYPE html>
<html>
<head><title>PopupList</title>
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
<div><asp:ListBox id="ListBox1" runat="server" /></div>
<div><asp:Label id="BottomButtons" runat="server" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Errors._404_error" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>404</title>
</head>
<body class="error">
    <form id="form1" runat="server">
        <h1>404</h1>
        <p><%= SSWeb.HelperClasses.Strings.frmError._404 %></p>
        <p><a href="<%= ResolveUrl("~/Default.aspx") %>"><%= ResolveUrl("~/Default.aspx") %></a></p>
    </form>
</body>
</html>

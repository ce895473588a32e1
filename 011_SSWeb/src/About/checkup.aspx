<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.About.Checkup" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="Form1" runat="server">
    <asp:Label ID="Results" runat="server" />
</form>
</body>
</html>

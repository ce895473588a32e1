<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.frmCheckUp" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
    <asp:Label ID="txtResults" runat="server" />
    <asp:Panel ID="NoFrameworkPanel" runat="server" />
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Default.aspx.cs" Inherits="SSWeb.Services.Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Web Services</title>
</head>
<body>
    <asp:Literal ID="NoteText" runat="server" />
    <asp:Literal ID="txtTabs" runat="server" />
    <asp:Literal ID="txtDescription" runat="server" />
</body>
</html>

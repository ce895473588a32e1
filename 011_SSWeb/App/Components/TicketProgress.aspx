<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.TicketProgress" %>
<%@ Register TagPrefix="uc" TagName="ProgressBarList" Src="~/Components/ProgressBarList.ascx" %>
<!DOCTYPE html>
<html>
<head><title>TicketProgress</title>
</head>
<body>
<form id="Form1" runat="server">
<div><uc:ProgressBarList id="ProgressBarList1" runat="server" /></div>
<div><asp:Label id="RefreshLabel" runat="server" /></div>
<div><asp:Label id="RefreshParentLabel" runat="server" /></div>
<div><asp:Button id="Button1" runat="server" Text="Button1" /></div>
</form>
</body>
</html>

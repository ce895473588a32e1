<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.ProgressPopup" %>
<%@ Register TagPrefix="uc" TagName="ProgressBarList" Src="~/Components/ProgressBarList.ascx" %>
<!DOCTYPE html>
<html>
<head><title>ProgressPopup</title>
</head>
<body>
<form id="Form1" runat="server">
<div><uc:ProgressBarList id="ProgressBarList1" runat="server" /></div>
<div><asp:Panel id="RefreshPanel" runat="server" /></div>
<div><asp:LinkButton id="RefreshButton" runat="server" Text="Refresh Button" /></div>
<div><asp:Panel id="ClosePanel" runat="server" /></div>
</form>
</body>
</html>

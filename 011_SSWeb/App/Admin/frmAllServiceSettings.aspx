<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmAllServiceSettings" %>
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
<div><asp:TextBox id="txtAllDefaultSessionTimeOut" runat="server" /></div>
<div><asp:TextBox id="txtAllDefaultMaxSessionsTrackedPerSite" runat="server" /></div>
<div><asp:TextBox id="txtAllLogReaderTimeSlice" runat="server" /></div>
<div><asp:TextBox id="txtAllLogReaderThreads" runat="server" /></div>
<div><asp:DropDownList id="lstAllWorkerThreadPriority" runat="server" /></div>
<div><asp:TextBox id="txtAllWorkerRowsBeforeSleep" runat="server" /></div>
<div><asp:TextBox id="txtAllWorkerSleepTime" runat="server" /></div>
<div><asp:TextBox id="txtAllDebugLevel" runat="server" /></div>
<div><asp:Panel id="pnlTopRow" runat="server" /></div>
<div><asp:LinkButton id="btnSetAll" runat="server" Text="Set All" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:LinkButton id="btnGo" runat="server" Text="Go" /></div>
<div><asp:Label id="lblTable" runat="server" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmExtensionSettings" %>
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
<div><asp:LinkButton id="btnImageRemove" runat="server" Text="Image Remove" /></div>
<div><asp:LinkButton id="btnDocumentRemove" runat="server" Text="Document Remove" /></div>
<div><asp:LinkButton id="btnImageAdd" runat="server" Text="Image Add" /></div>
<div><asp:LinkButton id="btnDocumentAdd" runat="server" Text="Document Add" /></div>
<div><alsaro:ASPnetMenu id="WinXpMenu" runat="server" /></div>
<div><asp:TextBox id="txtDynamicAdd" runat="server" /></div>
<div><asp:TextBox id="txtDownloadAdd" runat="server" /></div>
<div><asp:LinkButton id="btnDownloadRemove" runat="server" Text="Download Remove" /></div>
<div><asp:LinkButton id="btnDynamicRemove" runat="server" Text="Dynamic Remove" /></div>
<div><asp:LinkButton id="btnDownloadAdd" runat="server" Text="Download Add" /></div>
<div><asp:LinkButton id="btnDynamicAdd" runat="server" Text="Dynamic Add" /></div>
<div><asp:ListBox id="lbImageExtensions" runat="server" /></div>
<div><asp:TextBox id="txtImageAdd" runat="server" /></div>
<div><asp:Panel id="Panel1" runat="server" /></div>
<div><asp:ListBox id="lbDocumentExtensions" runat="server" /></div>
<div><asp:ListBox id="lbDownloadExtensions" runat="server" /></div>
<div><asp:ListBox id="lbDynamicExtensions" runat="server" /></div>
<div><asp:TextBox id="txtDocumentAdd" runat="server" /></div>
</form>
</body>
</html>

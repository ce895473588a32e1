<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmSiteSettings" %>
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
<div><asp:Label id="Label2" runat="server" /></div>
<div><asp:Label id="Label3" runat="server" /></div>
<div><asp:RadioButton id="RadioButton1" runat="server" /></div>
<div><asp:RadioButton id="Radiobutton3" runat="server" /></div>
<div><asp:RadioButton id="Radiobutton5" runat="server" /></div>
<div><asp:RadioButton id="Radiobutton7" runat="server" /></div>
<div><asp:RadioButton id="Radiobutton9" runat="server" /></div>
<div><asp:Label id="Label4" runat="server" /></div>
<div><asp:Label id="Label1" runat="server" /></div>
<div><asp:TextBox id="txtSMTP" runat="server" /></div>
<div><asp:Label id="Label5" runat="server" /></div>
<div><asp:TextBox id="txtEmail" runat="server" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><table><tr id="pnlEntRow" runat="server"><td></td></tr></table></div>
<div><table><tr id="pnlPriorityRow" runat="server"><td></td></tr></table></div>
<div><table><tr id="pnlEntRow2" runat="server"><td></td></tr></table></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmLicensing" %>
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
<div><asp:Panel id="CurrentKeyPanel" runat="server" /></div>
<div><asp:Label id="lblLicenseKey" runat="server" /></div>
<div><asp:Label id="lblStatus" runat="server" /></div>
<div><asp:Label id="lblLimits" runat="server" /></div>
<div><asp:LinkButton id="ActivateButton" runat="server" Text="Activate Button" /></div>
<div><asp:LinkButton id="CancelActivation" runat="server" Text="Cancel Activation" /></div>
<div><asp:LinkButton id="ActivateNowButton" runat="server" Text="Activate Now Button" /></div>
<div><asp:LinkButton id="btnActivate" runat="server" Text="Activate" /></div>
<div><asp:TextBox id="txtLKey" runat="server" /></div>
<div><asp:TextBox id="txtEAddress" runat="server" /></div>
<div><asp:Panel id="ActivateKeyPanel" runat="server" /></div>
<div><asp:Panel id="pnlChooseVersion" runat="server" /></div>
<div><asp:LinkButton id="LinkButton1" runat="server" Text="Link Button1" /></div>
<div><asp:LinkButton id="LinkButton2" runat="server" Text="Link Button2" /></div>
<div><asp:LinkButton id="btnProfessional" runat="server" Text="Professional" /></div>
<div><asp:Panel id="pnlThankYou" runat="server" /></div>
<div><asp:RadioButtonList id="rbChooseOne" runat="server" /></div>
<div><asp:TextBox id="RegistrationEmail" runat="server" /></div>
<div><asp:TextBox id="RegistrationCode" runat="server" /></div>
<div><asp:Panel id="RegisterPanel" runat="server" /></div>
<div><asp:LinkButton id="ActivateFreeVersionButton" runat="server" Text="Activate Free Version Button" /></div>
<div><asp:LinkButton id="ActivateFreeVersionBack" runat="server" Text="Activate Free Version Back" /></div>
<div><asp:LinkButton id="ActivateLicenseBack" runat="server" Text="Activate License Back" /></div>
<div><asp:TextBox id="txtPassword" runat="server" /></div>
</form>
</body>
</html>

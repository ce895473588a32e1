<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Admin.GettingStarted.frmGettingStarted" MasterPageFile="~/MasterPages/dummy.master" %>
<%@ Register TagPrefix="gs" Namespace="SSWeb.Admin.GettingStarted" Assembly="SSWeb" %>
<asp:Content ContentPlaceHolderID="MPH" runat="server">
    <h2><asp:Literal ID="HeaderLiteral" runat="server" /></h2>
    <p><asp:Literal ID="SubHeaderLiteral" runat="server" /></p>
    <gs:GettingStartedList ID="LicensingGettingStartedList" runat="server" />
    <p><ev:GlobalizedCheckbox ID="chkDontShowAgain" runat="server" /></p>
    <ev:ButtonBarIcon ID="btnGo" runat="server" ResourceIDGlobal="@OK" ClientSideScriptOnClick="ClosePopup(); return false;" />
</asp:Content>
<asp:Content ContentPlaceHolderID="Scripts" runat="server">
    <script type="text/javascript">
        function ClosePopup() { if (window.parent && window.parent.CloseHyperWindow) window.parent.CloseHyperWindow(); else window.close(); }
    </script>
</asp:Content>

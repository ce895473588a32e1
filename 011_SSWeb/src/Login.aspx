<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Login" MasterPageFile="~/MasterPages/dummy.master" %>
<asp:Content ContentPlaceHolderID="MPH" runat="server">
    <asp:Panel ID="pnlLogin" runat="server" DefaultButton="btnLogin">
        <p><ev:GlobalizedLabel ID="lblSiteID" runat="server" ResourceIDGlobal="@SiteName" AssociatedControlID="txtSiteID" /><br />
            <asp:TextBox ID="txtSiteID" runat="server" /></p>
        <p><ev:GlobalizedLabel ID="lblUsername" runat="server" ResourceIDGlobal="@UserName" AssociatedControlID="txtUsername" /><br />
            <asp:TextBox ID="txtUsername" runat="server" /></p>
        <p><ev:GlobalizedLabel ID="lblPassword" runat="server" ResourceIDGlobal="@Password" AssociatedControlID="txtPassword" /><br />
            <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
        <p><asp:Button ID="btnLogin" runat="server" /></p>
    </asp:Panel>
</asp:Content>
<asp:Content ContentPlaceHolderID="helpLink" runat="server">
    <asp:HyperLink ID="lnkForgotPassword" runat="server" NavigateUrl="~/frmForgotPassword.aspx" />
</asp:Content>

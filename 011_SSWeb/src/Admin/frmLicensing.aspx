<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.Admin.frmLicensing" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:CustomPageTitle ID="Custompagetitle2" runat="server" />
    <skin:SkinTextImageButton ID="ActivateImageButton" runat="server" />
    <asp:Literal ID="FreeVersionInfo" runat="server" />
    <skin:SkinTextImageButton ID="ReactivateImageButton" runat="server" />
    <asp:Label ID="lblLicenseKey" runat="server" />
    <asp:Label ID="lblStatus" runat="server" />
    <asp:Label ID="lblLimits" runat="server" />
    <asp:TextBox ID="txtLKey" runat="server" />
    <asp:TextBox ID="txtEAddress" runat="server" />
    <asp:TextBox ID="txtPassword" runat="server" />
    <table id="ShowLicenseFreeVersionTable" runat="server"><tr><td></td></tr></table>
    <table id="ShowLicensePaidVersionTable" runat="server"><tr><td></td></tr></table>
    <table id="ActivateNowTable" runat="server"><tr><td></td></tr></table>
    <skin:SkinTextImageButton ID="ActivateNowCancelButton" runat="server" />
    <asp:Literal ID="ActivateSuccessfullyMessage" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel2" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel3" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel4" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel5" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel6" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel7" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL1" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL2" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL3" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL5" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL6" runat="server" />
    <ev:GlobalizedLabel ID="GLOBALIZEDLABEL7" runat="server" />
    <skin:SkinTextImageButton ID="EnterNewKeyButton" runat="server" />
    <skin:IconBarSeparator ID="Iconbarseparator2" runat="server" />
    <skin:SkinTextImageButton ID="Skintextimagebutton1" runat="server" />
    <skin:SkinTextImageButton ID="Skintextimagebutton2" runat="server" />
    <skin:SkinTextImageButton ID="GoToStep2Button" runat="server" />
    <table id="ActivateNowTableStep2" runat="server"><tr><td></td></tr></table>
    <skin:SkinTextImageButton ID="BackToStep1Button" runat="server" />
    <skin:IconBarSeparator ID="Iconbarseparator1" runat="server" />
    <skin:SkinTextImageButton ID="ActivateNowButton" runat="server" />
    <skin:SkinTextImageButton ID="CancelButton" runat="server" />
    <ev:GlobalizedLabel ID="Globalizedlabel4" runat="server" />
    <asp:Label ID="lblLicenseType" runat="server" />
    <table><tr id="ActivatedSuccessfully" runat="server"><td></td></tr></table>
</asp:Content>

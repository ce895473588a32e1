<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.Skins._controls.YesNoDialog" %>
<%@ Register TagPrefix="skin" Namespace="SSWeb.Skins._controls" Assembly="SSWeb" %>
<asp:Label ID="lblTitleBarText" runat="server" />
<skin:SkinTextImageButton ID="OKImageButton" runat="server" />
<skin:IconBarSeparator ID="IconBarSeparator1" runat="server" />
<skin:SkinTextImageButton ID="CancelImageButton" runat="server" />
<ev:GlobalizedLabel ID="Globalizedlabel1" runat="server" />

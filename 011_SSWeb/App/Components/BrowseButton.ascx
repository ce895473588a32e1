<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.BrowseButton" %>
<asp:TextBox id="BrowseLocation" runat="server" />
<asp:Label id="scriptFunc" runat="server" />
<asp:Label id="BrowseButtonLabel" runat="server" />

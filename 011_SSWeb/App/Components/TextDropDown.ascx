<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.TextDropDown" %>
<asp:Label id="lblStaticDate" runat="server" />
<asp:Label id="scriptFunc" runat="server" />
<asp:TextBox id="txtWord" runat="server" />
<asp:Label id="lblDate" runat="server" />

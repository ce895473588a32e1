<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.CalendarDropDown" %>
<asp:Label id="scriptFunc" runat="server" />
<asp:TextBox id="txtDate" runat="server" />
<asp:Label id="lblDate" runat="server" />
<asp:Label id="lblStaticDate" runat="server" />

<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.TextBoxWithStatic" %>
<asp:TextBox id="txtValue" runat="server" />
<asp:Label id="lblValue" runat="server" />

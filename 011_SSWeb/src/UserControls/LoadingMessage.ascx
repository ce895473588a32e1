<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.LoadingMessage" %>
<ev:GlobalizedLabel ID="GlobalizedLabel1" runat="server" />
<asp:Image ID="Image1" runat="server" />

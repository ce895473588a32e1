<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.UserControls.ItemViewer" %>
<%@ Register TagPrefix="ssc" Namespace="SSWeb.UserControls.Common" Assembly="SSWeb" %>
<ssc:WidgetContainer ID="WidgetContainer1" runat="server" />
<ev:GlobalizedLabel ID="globalizedLabel" runat="server" />

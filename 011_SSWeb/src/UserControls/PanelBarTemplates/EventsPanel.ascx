<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.PanelBarTemplates.EventsPanel" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<ev:MiniButtonBar ID="MBB" runat="server" />
<telerik:RadTreeView ID="EventsTV" runat="server" />

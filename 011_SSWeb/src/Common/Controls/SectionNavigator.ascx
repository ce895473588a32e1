<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.Common.Controls.SectionNavigator" %>
<div class="section-navigator"><hc:HyperTreeView ID="tvSection" runat="server" /></div>

<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSWeb.ProgressBarList" %>
<table id="TheTable" runat="server"></table>
<asp:Label id="HeaderLabel" runat="server" />

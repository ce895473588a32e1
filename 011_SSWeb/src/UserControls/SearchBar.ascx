<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.SearchBar" %>
<asp:Label ID="FilterBoxLabel" runat="server" />
<ev:ButtonBarImageIcon ID="btnGo" runat="server" />
<ev:ButtonBarImageIcon ID="btnClear" runat="server" />
<asp:TextBox ID="FilterBox" runat="server" />
<ev:ScriptBlock ID="filterbarScripts" runat="server" />

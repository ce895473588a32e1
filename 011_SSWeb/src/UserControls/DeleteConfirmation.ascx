<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.DeleteConfirmation" %>
<div id="DeleteConfirmation" class="dialog" style="display: none">
    <h2><asp:Literal ID="HeaderText" runat="server" /></h2>
    <p id="DeleteConfirmText"></p>
    <ev:GlobalizedCheckbox ID="chkHide" runat="server" />
    <ev:ButtonBarIcon ID="SaveButton" runat="server" ResourceIDGlobal="@OK" ClientSideScriptOnClick="return true;" />
    <ev:ButtonBarIcon ID="CancelButton" runat="server" ResourceIDGlobal="@Cancel" ClientSideScriptOnClick="return false;" />
</div>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="SSWeb.UserControls.DragDrop" %>
<div id="DragDropHelper" style="display: none"></div>

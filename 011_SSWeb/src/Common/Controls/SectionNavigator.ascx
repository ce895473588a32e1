<%@ Control Language="C#" Inherits="EvbeDex.Web.SmarterPanelItem" %>
<div class="section-navigator"></div>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="SSWeb.Alerts.frmAlert" MasterPageFile="~/MasterPages/Default/Inner.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ID="Content1" ContentPlaceHolderID="MPH" runat="server">
    <ev:ButtonBarIcon ID="btnSave" runat="server" />
    <ev:ButtonBarIcon ID="btnAdd" runat="server" />
    <ev:ButtonBarEditIcon ID="btnEdit" runat="server" />
    <ev:ButtonBarDeleteIcon ID="btnDelete" runat="server" />
    <ev:ButtonBarIcon ID="btnCancel" runat="server" />
    <telerik:RadTabStrip ID="TabStrip" runat="server" />
    <telerik:RadTab ID="Tab1" runat="server" />
    <telerik:RadTab ID="Tab2" runat="server" />
    <telerik:RadMultiPage ID="MP1" runat="server">
        <telerik:RadPageView ID="OptionsTab" runat="server" />
        <telerik:RadPageView ID="ActionsTab" runat="server" />
    </telerik:RadMultiPage>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:TextSetting ID="txtHookName" runat="server" />
    <hc:DropDownSetting ID="ddlEventGroup" runat="server" />
    <hc:DropDownSetting ID="ddlEventCategory" runat="server" />
    <hc:DropDownSetting ID="ddlEventType" runat="server" />
    <asp:Table ID="OptionsTable" runat="server" />
    <asp:Table ID="ConditionsTable" runat="server" />
    <ev:GlobalizedCheckbox ID="enabled_timeofday" runat="server" />
    <asp:DropDownList ID="conditiontype_timeofday" runat="server" />
    <telerik:RadTimePicker ID="condition_timeofday" runat="server" />
    <ev:GlobalizedLabel ID="GlobalizedLabel7" runat="server" />
    <telerik:RadTimePicker ID="condition2_timeofday" runat="server" />
    <ev:HyperContextMenu ID="HyperContextMenu1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
    <hc:HyperGrid ID="HyperGrid1" runat="server" />
</asp:Content>

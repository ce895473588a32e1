<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmAddEditSite" %>
<%@ Register TagPrefix="alsaro" Namespace="ALSARO.WebControls.Navigation" Assembly="ALSARO.WebControls.Navigation" %>
<%@ Register TagPrefix="uc" TagName="BrowseButton" Src="~/Components/BrowseButton.ascx" %>
<!DOCTYPE html>
<html>
<head><title><%= ApplicationTitleString %></title>
</head>
<body>
<form id="Form1" runat="server">
<div class="titletext"><%= Title %></div>
<div class="tiptext"><%= TipText %></div>
<div class="tiptextsuccess"><%= ResultSuccess %></div>
<div class="tiptextfailure"><%= ResultFailure %></div>
<div class="errortext"><%= ErrorText %></div>
<div><uc:BrowseButton id="SmarterLogBrowse" runat="server" /></div>
<div><uc:BrowseButton id="ExportLocationBrowse" runat="server" /></div>
<div><uc:BrowseButton id="LogFileBrowse" runat="server" /></div>
<div><alsaro:ASPnetMenu id="WinXpMenu" runat="server" /></div>
<div><asp:TextBox id="txtSiteID" runat="server" /></div>
<div><asp:Label id="lblSiteID" runat="server" /></div>
<div><asp:TextBox id="txtDomainName" runat="server" /></div>
<div><asp:DropDownList id="lstServer" runat="server" /></div>
<div><asp:Label id="lblServerName" runat="server" /></div>
<div><asp:TextBox id="txtFirstName" runat="server" /></div>
<div><asp:TextBox id="txtLastName" runat="server" /></div>
<div><asp:TextBox id="txtAdminUserName" runat="server" /></div>
<div><asp:TextBox id="txtAdminPassword" runat="server" /></div>
<div><asp:Label id="lblAdminPass" runat="server" /></div>
<div><asp:DropDownList id="lstTimeZone" runat="server" /></div>
<div><table><tr id="pnlConfirm" runat="server"><td></td></tr></table></div>
<div><asp:LinkButton id="btnShowServerList" runat="server" Text="Show Server List" /></div>
<div><asp:LinkButton id="btnSave" runat="server" Text="Save" /></div>
<div><asp:LinkButton id="btnAdd" runat="server" Text="Add" /></div>
<div><asp:LinkButton id="btnCancel" runat="server" Text="Cancel" /></div>
<div><asp:LinkButton id="btnForce" runat="server" Text="Force" /></div>
<div><asp:LinkButton id="btnYes" runat="server" Text="Yes" /></div>
<div><asp:LinkButton id="btnNo" runat="server" Text="No" /></div>
<div><table><tr id="pnlStep1" runat="server"><td></td></tr></table></div>
<div><table><tr id="pnlStep2" runat="server"><td></td></tr></table></div>
<div><asp:LinkButton id="btnStep1" runat="server" Text="Step1" /></div>
<div><asp:LinkButton id="btnStep2" runat="server" Text="Step2" /></div>
<div><asp:LinkButton id="btnBackStep1" runat="server" Text="Back Step1" /></div>
<div><asp:Label id="lblSaved" runat="server" /></div>
<div><table><tr id="pnlSaved" runat="server"><td></td></tr></table></div>
<div><table><tr id="pnlLogLocation" runat="server"><td></td></tr></table></div>
<div><asp:LinkButton id="btnBackStep3" runat="server" Text="Back Step3" /></div>
<div><asp:LinkButton id="btnBackStep2" runat="server" Text="Back Step2" /></div>
<div><asp:LinkButton id="btnStep3" runat="server" Text="Step3" /></div>
<div><asp:TextBox id="FtpServer" runat="server" /></div>
<div><asp:TextBox id="FtpPort" runat="server" /></div>
<div><asp:TextBox id="FtpDirectory" runat="server" /></div>
<div><asp:TextBox id="FtpUsername" runat="server" /></div>
<div><asp:TextBox id="FtpPassword" runat="server" /></div>
<div><asp:DropDownList id="FtpInterval" runat="server" /></div>
<div><asp:Label id="lblAdminUser" runat="server" /></div>
<div><asp:DropDownList id="lstLogFormat" runat="server" /></div>
<div><asp:TextBox id="txtWildcard" runat="server" /></div>
<div><asp:DropDownList id="lstDefaultLogFileDays" runat="server" /></div>
<div><asp:TextBox id="txtLogFileExportLocURL" runat="server" /></div>
<div><asp:DropDownList id="lstMonthsToKeepSmStats" runat="server" /></div>
<div><asp:LinkButton id="AutoGenerateButton" runat="server" Text="Auto Generate Button" /></div>
<div><asp:DropDownList id="LogLocation" runat="server" AutoPostBack="true" /></div>
<div><table><tr id="LocalPanel" runat="server"><td></td></tr></table></div>
<div><table><tr id="FTPPanel" runat="server"><td></td></tr></table></div>
<div><asp:Label id="ServerLabel" runat="server" /></div>
<div><asp:LinkButton id="TestFTPButton" runat="server" Text="Test FTPButton" /></div>
<div><asp:Label id="FtpTestResults" runat="server" /></div>
<div><table><tr id="FtpTestResultsPanel" runat="server"><td></td></tr></table></div>
<div><asp:RadioButton id="rbUseExistingUser" runat="server" AutoPostBack="true" /></div>
<div><asp:RadioButton id="rbCreatePrimaryUser" runat="server" AutoPostBack="true" /></div>
<div><asp:TextBox id="txtAdminEditPassword" runat="server" /></div>
<div><asp:TextBox id="txtAdminEditFirstName" runat="server" /></div>
<div><asp:TextBox id="txtAdminEditLastName" runat="server" /></div>
<div><asp:TextBox id="txtAdminEditUserName" runat="server" /></div>
<div><table><tr id="pnlStep2Alt" runat="server"><td></td></tr></table></div>
<div><asp:DropDownList id="lstSiteAdmin" runat="server" /></div>
<div><table><tr id="pnlStep3" runat="server"><td></td></tr></table></div>
<div><asp:Label id="FtpDirectoryBrowseButtonLabel" runat="server" /></div>
<div><asp:Label id="FtpDirectoryscriptFunc" runat="server" /></div>
<div><asp:CheckBox id="chkStripAfterSemi" runat="server" /></div>
<div><asp:Label id="lblConfirmWarning" runat="server" /></div>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSWeb.frmImportSettings" %>
<%@ Register TagPrefix="alsaro" Namespace="ALSARO.WebControls.Navigation" Assembly="ALSARO.WebControls.Navigation" %>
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
<div><alsaro:ASPnetMenu id="WinXpMenu" runat="server" /></div>
<div><asp:DropDownList id="TimeZoneDropList" runat="server" /></div>
<div><asp:Panel id="ChoosePanel" runat="server" /></div>
<div><asp:Panel id="VerifyPanel" runat="server" /></div>
<div><asp:ListBox id="lbDynamicExtensions" runat="server" /></div>
<div><asp:Label id="FinishText" runat="server" /></div>
<div><asp:Panel id="FinishUpPanel" runat="server" /></div>
<div><asp:Label id="lblAltMenu" runat="server" /></div>
<div><asp:LinkButton id="btnDynamicRemove" runat="server" Text="Dynamic Remove" /></div>
<div><asp:LinkButton id="btnPage1Next" runat="server" Text="Page1Next" /></div>
<div><asp:LinkButton id="btnPage2Back" runat="server" Text="Page2Back" /></div>
<div><asp:LinkButton id="btnPage2Next" runat="server" Text="Page2Next" /></div>
<div><asp:LinkButton id="btnPage3Back" runat="server" Text="Page3Back" /></div>
<div><asp:LinkButton id="btnPage3Finish" runat="server" Text="Page3Finish" /></div>
<div><asp:Label id="DoneText" runat="server" /></div>
<div><asp:Panel id="DonePanel" runat="server" /></div>
<div><asp:Label id="Label2" runat="server" /></div>
<div><asp:LinkButton id="Linkbutton1" runat="server" Text="Linkbutton1" /></div>
<div><asp:ListBox id="Listbox1" runat="server" /></div>
<div><asp:LinkButton id="Linkbutton2" runat="server" Text="Linkbutton2" /></div>
<div><asp:Label id="Label3" runat="server" /></div>
<div><asp:LinkButton id="Linkbutton3" runat="server" Text="Linkbutton3" /></div>
<div><asp:ListBox id="Listbox2" runat="server" /></div>
<div><asp:LinkButton id="Linkbutton4" runat="server" Text="Linkbutton4" /></div>
<div><asp:DropDownList id="ExclusionType" runat="server" /></div>
<div><asp:RadioButtonList id="Radiobuttonlist1" runat="server" /></div>
<div><asp:Panel id="ExcludeIPPanel" runat="server" /></div>
<div><asp:LinkButton id="AddExclusionButton" runat="server" Text="Add Exclusion Button" /></div>
<div><asp:TextBox id="IPToExclude" runat="server" /></div>
<div><asp:LinkButton id="IPExclusionBack" runat="server" Text="IPExclusion Back" /></div>
<div><asp:LinkButton id="IPExclusionNext" runat="server" Text="IPExclusion Next" /></div>
<div><asp:LinkButton id="IPExclusionRangeBack" runat="server" Text="IPExclusion Range Back" /></div>
<div><asp:LinkButton id="IPExclusionRangeNext" runat="server" Text="IPExclusion Range Next" /></div>
<div><asp:LinkButton id="DirectoryExclusionBack" runat="server" Text="Directory Exclusion Back" /></div>
<div><asp:LinkButton id="DirectoryExclusionNext" runat="server" Text="Directory Exclusion Next" /></div>
<div><asp:LinkButton id="FilenameExclusionBack" runat="server" Text="Filename Exclusion Back" /></div>
<div><asp:LinkButton id="FilenameExclusionNext" runat="server" Text="Filename Exclusion Next" /></div>
<div><asp:Label id="Label5" runat="server" /></div>
<div><asp:Label id="Label6" runat="server" /></div>
<div><asp:Label id="Label1" runat="server" /></div>
<div><asp:Panel id="ExcludeIPRangePanel" runat="server" /></div>
<div><asp:Panel id="ExcludeDirectoryPanel" runat="server" /></div>
<div><asp:Panel id="ExcludeFilenamePanel" runat="server" /></div>
<div><asp:TextBox id="IPRangeStart" runat="server" /></div>
<div><asp:TextBox id="IPRangeStop" runat="server" /></div>
<div><asp:TextBox id="DirectoryToExclude" runat="server" /></div>
<div><asp:TextBox id="FileToExclude" runat="server" /></div>
<div><table><tr id="IPExclusionButtonsRow" runat="server"><td></td></tr></table></div>
<div><table><tr id="IPExclusionRangeButtonsRow" runat="server"><td></td></tr></table></div>
<div><table><tr id="DirectoryExclusionButtonsRow" runat="server"><td></td></tr></table></div>
<div><table><tr id="FilenameExclusionButtonsRow" runat="server"><td></td></tr></table></div>
<div><asp:Label id="Label4" runat="server" /></div>
<div><asp:TextBox id="RandomQuerystringsBox" runat="server" /></div>
<div><asp:Label id="Label7" runat="server" /></div>
<div><asp:CheckBox id="chkStripAfterSemi" runat="server" /></div>
<div><asp:Label id="Label8" runat="server" /></div>
<div><asp:LinkButton id="DirectoryInclusionNext" runat="server" Text="Directory Inclusion Next" /></div>
<div><asp:LinkButton id="DirectoryInclusionBack" runat="server" Text="Directory Inclusion Back" /></div>
<div><asp:Label id="Label9" runat="server" /></div>
<div><asp:LinkButton id="FilenameInclusionNext" runat="server" Text="Filename Inclusion Next" /></div>
<div><asp:LinkButton id="FilenameInclusionBack" runat="server" Text="Filename Inclusion Back" /></div>
<div><asp:TextBox id="DirectoryToInclude" runat="server" /></div>
<div><asp:Panel id="IncludeDirectoryPanel" runat="server" /></div>
<div><asp:TextBox id="FileToInclude" runat="server" /></div>
<div><asp:Panel id="IncludeFilenamePanel" runat="server" /></div>
<div><table><tr id="DirectoryInclusionButtonsRow" runat="server"><td></td></tr></table></div>
<div><table><tr id="FilenameInclusionButtonsRow" runat="server"><td></td></tr></table></div>
<div><asp:RadioButtonList id="Page2Option" runat="server" /></div>
</form>
</body>
</html>

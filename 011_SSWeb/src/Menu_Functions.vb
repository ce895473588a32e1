' Builds the navigation menu for admin and client pages from an XML menu file. BuildAdminMenu and
' BuildDynamicMenu check for a current user and pass a fixed file to BuildMenuFromFile. For Mac,
' WebTV or Opera browsers, BuildMenuFromFile writes a static HTML table into a fallback label.
' Otherwise it fills the menu control with a home item, the file's items and a fixed Help group.
' The break helpers insert disabled separator items that share one ID.
Imports ALSARO.WebControls
Imports ALSARO.WebControls.Navigation

Namespace SSWeb
    Module MENU_Functions

        ''' <summary>
        ''' Adds a disabled separator styled "menubreak" for both normal and hover states; every
        ''' break gets the same ID, "i_MenuBreak".
        ''' </summary>
        Public Sub AddMenuBreak(ByRef newGroup As MenuGroup)
            Dim i As MenuItem = newGroup.Items.Add()
            i.ID = "i_MenuBreak"
            i.CssClass = "menubreak"
            i.CssClassOver = "menubreak"
            i.IsDisabled = True
        End Sub

        ''' <summary>
        ''' Same as AddMenuBreak but with the darker "menubreakdark" style.
        ''' </summary>
        Public Sub AddDarkMenuBreak(ByRef newGroup As MenuGroup)
            Dim i As MenuItem = newGroup.Items.Add()
            i.ID = "i_MenuBreak"
            i.CssClass = "menubreakdark"
            i.CssClassOver = "menubreakdark"
            i.IsDisabled = True
        End Sub

        Public Sub BuildMenuFromFile(ByRef WinXPMenuIn As ASPnetMenu, ByRef _
            thePage As CustomPage, ByVal filename As String, ByVal lblAltMenu As System.Web.UI.WebControls.Label)
            Dim strPlatform As String = System.Web.HttpContext.Current.Request.Browser.Platform
            Dim strBrowser As String = System.Web.HttpContext.Current.Request.Browser.Browser.ToLower

            ' The fallback applies only when a label is supplied, and admin menus pass Nothing, so
            ' they always use the menu control. Platform and browser names are matched as
            ' lowercase substrings.
            If Not lblAltMenu Is Nothing And (strPlatform.ToLower.IndexOf("mac") > -1 Or _
                    strPlatform.ToLower.IndexOf("webtv") > -1 Or strBrowser.IndexOf("opera") > -1) Then
                Dim sbMenu As New System.Text.StringBuilder

                sbMenu.AppendFormat("<Table border='0' cellpadding='0' cellspacing='0' class='{0}'><tr>", "mainmenu")
                sbMenu.AppendFormat("<td class={0}><a href='{1}'><img src='{2}' border='0'></a></td>", _
                    "mainmenu", SSWeb.Utility.WebSiteConstants.VirtualAppPath & "Client/frmCustomerWelcome.aspx", System.Web.HttpContext.Current.Session("ImagePath") & "MENU-home.gif")
                ' In the fallback, only the file's items follow the home image link; the Help
                ' group built below is not included.
                sbMenu.Append(MenuConfig.RenderFromFile_MenuOnly(filename, thePage))
                sbMenu.Append("</tr></table>")
                lblAltMenu.Text = sbMenu.ToString
                lblAltMenu.Visible = True
                WinXPMenuIn.Visible = False
            Else
                ' On the menu control path, client scripts load from the app's aspnet_client
                ' folder. Images resolve against the session ImagePath template after
                ' GetTemplateItem substitutes its placeholders.
                WinXPMenuIn.ClientScriptLocation = SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/aspnet_client/aspnetmenu_client/"
                WinXPMenuIn.ExpandDelay = 0
                WinXPMenuIn.ImagesBaseURL = thePage.GetTemplateItem("ImagePath")
                WinXPMenuIn.MenuStyle = ALSARO.WebControls.Navigation.ASPnetMenuStyle.ClassBased
                WinXPMenuIn.DefaultGroupCssClass = "submenu"
                WinXPMenuIn.DefaultItemCssClass = "submenuitem"
                WinXPMenuIn.DefaultItemCssClassOver = "submenuitemover"
                Dim i As MenuItem
                ' The file name doubles as the admin flag: only the exact string
                ' "Config/MenuAdmin.xml" selects the admin home target and the admin Help items.
                If filename = "Config/MenuAdmin.xml" Then
                    'Build Main page and admin page menu
                    WinXPMenuIn.TopGroup.CssClass = "mainmenu"
                    i = WinXPMenuIn.TopGroup.Items.Add()
                    i.Image = "MENU-home.gif"
                    ' Without an activated license, the admin home item leads to licensing instead
                    ' of site management.
                    If IsLicenseActivated Then
                        i.URL = SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/Admin/frmSiteManagement.aspx"
                    Else
                        i.URL = SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/Admin/frmLicensing.aspx"
                    End If
                Else
                    WinXPMenuIn.TopGroup.CssClass = "mainmenu"
                    i = WinXPMenuIn.TopGroup.Items.Add()
                    i.Image = "MENU-home.gif"
                    i.URL = SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/Client/frmCustomerWelcome.aspx"
                End If

                WinXPMenuIn.TopGroup.CssClass = "mainmenu"
                ' Items from the XML file are added after the home item and before Help, so the
                ' top group reads: home, file items, Help.
                MenuConfig.RenderFromFile(filename, WinXPMenuIn.TopGroup, thePage)

                ' Fixed menu items
                WinXPMenuIn.TopGroup.CssClass = "mainmenu"
                i = WinXPMenuIn.TopGroup.Items.Add()
                i.Label = "Help"
                i.CssClass = "mainmenuitem"
                i.CssClassOver = "mainmenuitemover"
                Dim newGroup As MenuGroup = i.AddSubGroup()
                newGroup.ID = "g_Help"
                AddMenuBreak(newGroup)
                ' Licensing items appear only on the admin menu and only for administrators, and
                ' "Order Now!" appears only while the free key is in use. The two breaks after
                ' "Activate Product" leave a double gap before "Help Topics".
                If filename = "Config/MenuAdmin.xml" And CurrentUser.isAdmin Then
                    ' Help / Activate product (if in trial)
                    If CurrentLicenseKey = FreeKey Then
                        i = newGroup.Items.Add()
                        i.ID = "i_HelpOrderNow"
                        i.Label = "Order Now!"
                        i.ClientSideOnClick = "Javascript:BringUpHelp('http://www.exampleware.example/Products/RalveLia/Pro/Pricing.htm')"
                        AddMenuBreak(newGroup)
                    End If
                    i = newGroup.Items.Add()
                    i.ID = "i_ActivateProduct"
                    i.Label = "Activate Product"
                    i.URL = SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/Admin/frmLicensing.aspx"
                    AddMenuBreak(newGroup)
                    AddMenuBreak(newGroup)
                End If
                i = newGroup.Items.Add()
                i.ID = "i_HelpFile"
                i.Label = "Help Topics"
                ' Help Topics opens the same base address as CustomPage.HelpString, so its
                ' argument is empty when functionality is neither Professional nor Enterprise.
                i.ClientSideOnClick = "Javascript:BringUpHelp('" & CustomPage.HelpString & "')"
                AddMenuBreak(newGroup)
                If filename = "Config/MenuAdmin.xml" And CurrentUser.isAdmin Then
                    i = newGroup.Items.Add()
                    i.ID = "i_HelpGettingStarted"
                    i.Label = "Getting Started"
                    i.URL = SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/SidebarFrames.aspx?enablehelp=true"
                    i.URLTarget = "_top"
                    AddMenuBreak(newGroup)
                End If
                i = newGroup.Items.Add()
                i.ID = "i_STWebsite"
                i.Label = "Exampleware Web Site"
                i.ClientSideOnClick = "Javascript:BringUpWindow('http://www.exampleware.example')"
                AddMenuBreak(newGroup)
                i = newGroup.Items.Add()
                i.ID = "i_AboutSS"
                i.Label = "About RalveLia&#153;"
                i.ClientSideOnClick = "Javascript:BringUpAboutSS('" & SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/AboutSS/AboutSS.aspx')"
                AddMenuBreak(newGroup)
            End If
        End Sub

        ''' <summary>
        ''' Checks that a user object exists and builds the admin menu with no fallback label.
        ''' Response.Redirect ends the response by default, so the build does not run after a
        ''' redirect.
        ''' </summary>
        Public Sub BuildAdminMenu(ByRef WinXPMenuIn As ASPnetMenu, ByRef thePage As CustomPage)
            If CurrentUser Is Nothing Then
                System.Web.HttpContext.Current.Response.Redirect(SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/login.aspx")
            End If

            BuildMenuFromFile(WinXPMenuIn, thePage, "Config/MenuAdmin.xml", Nothing)
        End Sub

        ''' <summary>
        ''' Client counterpart of BuildAdminMenu; it passes the label so the listed browsers get the
        ''' static HTML menu.
        ''' </summary>
        Public Sub BuildDynamicMenu(ByRef WinXPMenuIn As ASPnetMenu, ByRef thePage As CustomPage, ByRef lblAltMenu As System.Web.UI.WebControls.Label)
            If CurrentUser Is Nothing Then
                System.Web.HttpContext.Current.Response.Redirect(SSWeb.Utility.WebSiteConstants.VirtualAppPathNS & "/login.aspx")
            End If

            BuildMenuFromFile(WinXPMenuIn, thePage, "Config/MenuClient.xml", lblAltMenu)
        End Sub

    End Module
End Namespace

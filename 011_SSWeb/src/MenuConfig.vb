' Builds site navigation from an XML menu definition file, filtering each element by its
' comma-separated Requires tokens against the current user, marketing setting and license state.
' All three render routines load the file text through a shared lock into the page cache, keyed by
' physical path, with a file dependency so that an edit to the file evicts the entry. They then
' walk the XML forward-only with XmlTextReader. One routine emits HTML table rows for the part
' under a named Menu heading. One emits only the top-level Menu cells. One fills a MenuGroup
' control tree, using stacks to track nesting.
Imports System
Imports System.Web
Imports System.Web.Caching
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Collections
Imports SSWeb.Utility
Imports RalveLia.Config
Namespace SSWeb
''' <summary>
''' Holds only shared members, so every request shares the ID counter and the load lock.
''' </summary>
Public Class MenuConfig

    ''' <summary>
    ''' Counter behind GetUniqueID. Because it is shared, IDs keep growing across all requests for
    ''' the life of the application domain, and the first one handed out is 1.
    ''' </summary>
    Shared idmaker As Integer = 0
    ''' <summary>
    ''' Single lock object used by all three render routines around the cache check-and-load, so one
    ''' request at a time reads a missing file and inserts it into the cache.
    ''' </summary>
    Shared loadlocker As Object = "loadlocker"

    ''' <summary>
    ''' Interlocked.Increment returns the new value atomically, so concurrent requests building
    ''' menus never receive the same number. After Int32.MaxValue it wraps to Int32.MinValue.
    ''' </summary>
    Protected Shared Function GetUniqueID() As Integer
        Return Threading.Interlocked.Increment(idmaker)
    End Function

    ''' <summary>
    ''' Returns Nothing unchanged. Otherwise it URL-encodes the value and also turns apostrophes
    ''' into %27, because the resulting URLs are placed inside single-quoted JavaScript strings in
    ''' onClick handlers and menu URLs.
    ''' </summary>
    Private Shared Function UrlEncodeValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return HttpUtility.UrlEncode(value).Replace("'", "%27")
    End Function

#Region "Render polymorphic functions"


    ''' <summary>
    ''' Returns an HTML table holding only the contents of the first Menu whose Text equals
    ''' menuStart, ignoring case, indented by nesting depth. For menuStart "Reports" and the input
    ''' File(...), Reports(MenuItem, Sales(ReportMenuItem)), File yields nothing. Reports renders at
    ''' depth 1, and MenuItem also at depth 1. Sales renders at depth 2, with its ReportMenuItem at
    ''' depth 2. After the Reports end tag, nothing more renders. Each link's onClick steers the
    ''' opener window and closes the current one.
    ''' </summary>
    Public Shared Function RenderFromFile(ByVal filename As String, ByVal thePage As CustomPage, ByVal menuStart As String) As String
        'must come from physical path
        Dim targetDepth As Integer
        Dim currReportId As Integer
        Dim ProperStartFound As Boolean

        Dim sbBuffer As New Text.StringBuilder
        Dim tr As XmlTextReader = Nothing

        ' Depth relative to the matched heading: 1 is the heading itself and each nested Menu adds
        ' 1. Depth goes up on a Menu start tag and down on its end tag, so every Menu needs a
        ' separate end tag. An empty <Menu/> produces no EndElement node.
        targetDepth = 0 '0 means don't render
        currReportId = 0
        ' Set once the matched heading closes. From then on every element is treated as disabled,
        ' so only the first matching heading is rendered.
        ProperStartFound = False

        ' Every row appended below goes inside this table. The closing tag is added after the
        ' reader loop.
        sbBuffer.Append("<Table border=0 cellspacing=0 cellpadding=0>")

        'var to contain config user information
        Dim cu_config As ConfigUser
        ' If looking up the current user's configuration throws for any reason, a
        ' default-constructed ConfigUser is used instead. Its UserName and CustomReports still
        ' feed the [Username] substitution and the custom reports placeholder.
        Try
            cu_config = ConfigUser.GetOne([Global].CurrentUser.siteID, [Global].CurrentUser.userName, [Global].CurrentUser.isAdmin)
        Catch
            cu_config = New ConfigUser()
        End Try


        Try

            Dim l_FileContents As String = ""
            ' Check, read and insert all happen under one lock, so a cache miss is filled by one
            ' request while others wait and then find the cached text.
            SyncLock loadlocker
                l_FileContents = CType(thePage.Cache(WebSiteConstants.PhysicalAppPath & filename), String)

                If l_FileContents Is Nothing Then
                    Dim sr As New StreamReader(WebSiteConstants.PhysicalAppPath & filename)
                    l_FileContents = sr.ReadToEnd()
                    sr.Close()

                    ' The cache entry depends on the physical file, so editing the menu XML drops
                    ' the cached text and the next call rereads it.
                    Dim key As New CacheDependency(WebSiteConstants.PhysicalAppPath & filename)

                    thePage.Cache.Insert(WebSiteConstants.PhysicalAppPath & filename, l_FileContents, key)
                End If
            End SyncLock

            ' Parses the cached string rather than the file, so each call reads no file unless the
            ' cache missed.
            tr = New XmlTextReader(New StringReader(l_FileContents))
            ' With no resolver, the reader does not fetch external DTDs or entities referenced by
            ' the menu file.
            tr.XmlResolver = Nothing
            ' Whitespace-only nodes are skipped, so Read yields only element and end-element nodes
            ' worth dispatching, plus any text or comments, which fall through.
            tr.WhitespaceHandling = WhitespaceHandling.None
            Dim displayEnabled As Boolean
            'We'll loop thru until we match the first thing passed in
            While (tr.Read)
                ' Visibility is decided per element, fresh on each node. Requires is not
                ' inherited, so an item inside a hidden Menu is judged only by its own Requires.
                displayEnabled = True
                Select Case tr.NodeType
                    Case XmlNodeType.Element
                        'Check for requirements
                        Dim req As String = tr.GetAttribute("Requires")
                        ' Once the heading has closed, the element stays disabled, because the
                        ' Requires checks below can only set displayEnabled to False and never
                        ' back to True.
                        If (ProperStartFound) Then displayEnabled = False
                        ' Tokens are ANDed: each listed token whose condition fails hides the
                        ' element. Tokens that match no case are ignored, so an empty token or an
                        ' unknown name has no effect.
                        If Not (req Is Nothing) AndAlso (req.Length > 0) Then

                            Dim rArr() As String
                            Dim rstr As String
                            Dim r_arr() As Char = {","c}
                            rArr = req.Split(r_arr)
                            For Each rstr In rArr
                                ' Tokens are uppercased but not trimmed, so "ADMIN, ENT" tests
                                ' ADMIN and then " ENT", which matches no case and is ignored.
                                Dim tmpreq As String = rstr.ToUpper
                                Select Case tmpreq
                                    Case "MARKETINGPRIVILEDGES"
                                        If Not RalveLia.Config.AppConfigFile.Settings.AllowMarketing Then
                                            displayEnabled = False
                                        End If
                                    Case "SITEADMIN"
                                        ' Shown when the user is either an administrator or the
                                        ' site owner. It is hidden only when neither is true.
                                        If (Not [Global].CurrentUser.isAdmin And Not [Global].CurrentUser.isSiteOwner) Then
                                            displayEnabled = False
                                        End If
                                    Case "ENT"
                                        ' Needs the license to be activated and its functionality
                                        ' to be Enterprise. Failing either check hides the
                                        ' element.
                                        If (Not Licensing.IsLicenseActivated Or Licensing.Functionality <> FunctionalityKeyType.Enterprise) Then
                                            displayEnabled = False
                                        End If
                                    Case "ADMIN"
                                        If (Not [Global].CurrentUser.isAdmin) Then
                                            displayEnabled = False
                                        End If
                                    Case "ACTIVATED"
                                        If Not Licensing.IsLicenseActivated Then
                                            displayEnabled = False
                                        End If
                                End Select
                            Next
                        End If

                        ' MenuSetup is the root element and produces no output. Element names not
                        ' listed here are ignored.
                        Select Case tr.Name
                            Case "MenuSetup"

                            Case "Menu"
                                ' Comparison ignores case. A nested Menu whose Text also equals
                                ' menuStart resets the depth to 1 rather than deepening it.
                                If tr.GetAttribute("Text").ToLower() = menuStart.ToLower Then
                                    'Only want to render items below a given heading
                                    targetDepth = 1
                                ElseIf (targetDepth >= 1) Then
                                    targetDepth = targetDepth + 1
                                End If

                                ' A Menu that is hidden by Requires still changed targetDepth
                                ' above, so depth tracking stays aligned with its end tag.
                                If displayEnabled And (targetDepth > 0) Then
                                    ' Indentation is three &nbsp; per level. The matched heading
                                    ' sits at depth 1 with 3, and a Menu nested inside it at depth
                                    ' 2 with 6.
                                    sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<u>{0}</u><br></td></tr>", tr.GetAttribute("Text"), 15 * targetDepth, New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                Else
                                    currReportId = currReportId + 1
                                End If

                            Case "MenuItem"
                                If displayEnabled And (targetDepth > 0) Then
                                    ' Any [Username] in the URL is replaced with the encoded
                                    ' configured user name. If that name is Nothing,
                                    ' String.Replace removes the placeholder. The path is prefixed
                                    ' with the virtual application root.
                                    Dim strUrl As String = WebSiteConstants.VirtualAppPath & tr.GetAttribute("URL").Replace("[Username]", UrlEncodeValue(cu_config.UserName))
                                    ' Navigates the window that opened this one, then closes the
                                    ' current window. The menu rows are meant for a window opened
                                    ' by another page.
                                    Dim strOnClick As String = "opener.window.location.href='" & strUrl & "'; window.close(); return true;"
                                    sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<a href='#' onClick=""{0}"" class=popupmenuitem>{1}</a></td></tr>", strOnClick, tr.GetAttribute("Text"), New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                End If
                            Case "MenuSubHeading"
                                'okay, maybe this should be obsoleted, if possible
                                If displayEnabled And (targetDepth > 0) Then
                                    ' Renders as underlined plain text with no link or click
                                    ' handler.
                                    Dim strText As String = tr.GetAttribute("Text")
                                    Dim strUrl As String = ""
                                    Dim strOnClick As String = "return false;"
                                    sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<u>{1}</u></td></tr>", strOnClick, tr.GetAttribute("Text"), New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                End If

                            Case "ReportMenuItem"
                                If displayEnabled And (targetDepth > 0) Then
                                    Dim strUrl As String
                                    Dim strOnClick As String
                                    Dim reportName As String = tr.GetAttribute("ReportName")
                                    ' When ReportName is missing or empty, the visible Text is
                                    ' used as the report name in the query string.
                                    If reportName Is Nothing OrElse reportName.Length = 0 Then
                                        reportName = tr.GetAttribute("Text")
                                    End If
                                    ' The report name is URL-encoded. ReportType goes into the
                                    ' query string as written in the XML.
                                    strUrl = String.Format(WebSiteConstants.VirtualAppPath & "Client/Reports/frmViewReports.aspx?ReportType={0}&subReportName={1}", tr.GetAttribute("ReportType"), HttpUtility.UrlEncode(reportName))
                                    strOnClick = "opener.window.location.href='" & strUrl & "'; window.close(); return true;"
                                    sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<a href='#' onClick=""{0}"" class=popupmenuitem>{1}</a></td></tr>", strOnClick, tr.GetAttribute("Text"), New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                End If

                            ' Breaks produce no row in this table view.
                            Case "MenuBreak"
                                'Its probably not going to be rendered so lets skip it!


                            Case "HelpMenuItem"
                                If displayEnabled And (targetDepth > 0) Then
                                    ' Opens the help page for the Topic, URL-encoded, through the
                                    ' client-side BringUpHelp function, then closes the current
                                    ' window.
                                    Dim strOnClick As String = "Javascript:BringUpHelp('" & CustomPage.HelpString & "?page=" & System.Web.HttpUtility.UrlEncode(tr.GetAttribute("Topic")) & "'); window.close(); return true;"
                                    sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<a href='#' onClick=""{0}"" class=popupmenuitem>{1}</a></td></tr>", strOnClick, tr.GetAttribute("Text"), New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                End If

                            Case "CustomReportsPlaceholder"
                                If displayEnabled And (targetDepth > 0) Then
                                    ' With no custom reports, a single non-navigating entry is
                                    ' shown in place of the list.
                                    If (cu_config.CustomReports.Count = 0) Then
                                        sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<a href='#' class=popupmenuitem>{0}</a></td></tr>", "No custom reports available", 15 * targetDepth, New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                    Else
                                        For Each r As ConfigReport In cu_config.CustomReports
                                            ' One row per custom report. The name is URL-encoded
                                            ' for the query string, including the
                                            ' apostrophe-to-%27 step, because it sits inside a
                                            ' quoted script string.
                                            Dim strUrl As String = String.Format(WebSiteConstants.VirtualAppPath & "Client/Reports/frmViewReports.aspx?Custom=True&ReportType=Custom&subReportName={0}", UrlEncodeValue(r.subReportName))
                                            Dim strOnClick As String = "opener.window.location.href='" & strUrl & "'; window.close(); return true;"
                                            ' The display name is HTML-encoded because it comes
                                            ' from user configuration rather than the menu file.
                                            sbBuffer.AppendFormat("<tr><td class=popupmenuitem>{2}<a href='#' onClick=""{0}"" class=popupmenuitem>{1}</a></td></tr>", strOnClick, HttpUtility.HtmlEncode(r.subReportName), New String(" ", targetDepth * 3).Replace(" ", "&nbsp;"))
                                        Next
                                    End If
                                End If
                        End Select
                    ' Only Menu end tags affect state. Other elements have no depth of their own.
                    Case XmlNodeType.EndElement
                        'Decrement the depth counter if they want the menu group that we're rendering from 

                        Select Case tr.Name
                            Case "Menu"
                                ' Closing the matched heading returns depth to 0 and marks the
                                ' heading as done, which disables every element after it.
                                If (targetDepth = 1) Then
                                    ProperStartFound = True ' Make it do whatever again
                                    targetDepth = targetDepth - 1
                                ElseIf (targetDepth > 0) Then
                                    targetDepth = targetDepth - 1
                                End If
                        End Select

                End Select
            End While
        Finally
            ' The reader is closed even when loading or parsing throws. The exception still
            ' propagates, so no partial table is returned.
            If Not tr Is Nothing Then
                tr.Close()
            End If
        End Try
        ' Closes the table opened before the reader loop.
        sbBuffer.Append("</table>")
        Return sbBuffer.ToString

    End Function
    ''' <summary>
    ''' Returns one &lt;td&gt; cell per visible top-level Menu, without a table or row wrapper, so
    ''' the caller must place the result inside a row. Each cell calls ShowMenu with the
    ''' frmShowMenu.aspx URL for that Menu's Text.
    ''' </summary>
    Public Shared Function RenderFromFile_MenuOnly(ByVal filename As String, ByVal thePage As CustomPage) As String

        'must come from physical path
        Dim currReportId As Integer

        Dim sbBuffer As New Text.StringBuilder
        Dim tr As XmlTextReader = Nothing

        ' Used here as the number of Menu elements currently open. A Menu start tag is rendered
        ' only when this is 0, meaning top level.
        currReportId = 0


        Try

            Dim l_FileContents As String = ""
            SyncLock loadlocker
                l_FileContents = CType(thePage.Cache(WebSiteConstants.PhysicalAppPath & filename), String)

                If l_FileContents Is Nothing Then
                    Dim sr As New StreamReader(WebSiteConstants.PhysicalAppPath & filename)
                    l_FileContents = sr.ReadToEnd()
                    sr.Close()

                    Dim key As New CacheDependency(WebSiteConstants.PhysicalAppPath & filename)

                    thePage.Cache.Insert(WebSiteConstants.PhysicalAppPath & filename, l_FileContents, key)
                End If
            End SyncLock

            ' Reader setup matches the other routines: cached string, no resolver, and whitespace
            ' skipped.
            tr = New XmlTextReader(New StringReader(l_FileContents))
            tr.XmlResolver = Nothing
            tr.WhitespaceHandling = WhitespaceHandling.None
            While (tr.Read)
                Select Case tr.NodeType
                    Case XmlNodeType.Element

                        'Taken out the current menu stuff (CurrentMenuGroup, etc..) because all this up to date does is create the dynamic javascript menu
                        Dim displayEnabled As Boolean = True

                        ' Requires tokens follow the same AND-with-ignored-unknowns rules as in
                        ' the table renderer.
                        Dim req As String = tr.GetAttribute("Requires")
                        If Not (req Is Nothing) AndAlso (req.Length > 0) Then

                            Dim rArr() As String
                            Dim rstr As String
                            Dim r_arr() As Char = {","c}
                            rArr = req.Split(r_arr)
                            For Each rstr In rArr
                                Dim tmpreq As String = rstr.ToUpper
                                Select Case tmpreq
                                    Case "MARKETINGPRIVILEDGES"
                                        If Not RalveLia.Config.AppConfigFile.Settings.AllowMarketing Then
                                            displayEnabled = False
                                        End If
                                    Case "SITEADMIN"
                                        If (Not [Global].CurrentUser.isAdmin And Not [Global].CurrentUser.isSiteOwner) Then
                                            displayEnabled = False
                                        End If
                                    Case "ENT"
                                        If (Not Licensing.IsLicenseActivated Or Licensing.Functionality <> FunctionalityKeyType.Enterprise) Then
                                            displayEnabled = False
                                        End If
                                    Case "ADMIN"
                                        If (Not [Global].CurrentUser.isAdmin) Then
                                            displayEnabled = False
                                        End If
                                    Case "ACTIVATED"
                                        If Not Licensing.IsLicenseActivated Then
                                            displayEnabled = False
                                        End If
                                End Select
                            Next
                        End If

                        Select Case tr.Name
                            Case "MenuSetup"

                            Case "Menu"
                                ' For <Menu Text="Reports"><Menu Text="Sales"></Menu></Menu><Menu
                                ' Text="Help"></Menu>, Reports renders at count 0 and count
                                ' becomes 1. Sales is skipped at count 1 and count becomes 2. The
                                ' end tags bring the count back to 0, and Help renders.
                                If displayEnabled AndAlso currReportId = 0 Then
                                    sbBuffer.AppendFormat("<td><a class='popupmainmenuitem' href='#' onClick=""ShowMenu('{0}'); return true;"">{1}</a></td>", WebSiteConstants.VirtualAppPath & "Components/frmShowMenu.aspx?MenuItem=" & HttpUtility.UrlEncode(tr.GetAttribute("Text")), tr.GetAttribute("Text"))
                                End If
                                ' Counted even when hidden, so Menus nested inside a hidden
                                ' top-level Menu are not promoted to top level.
                                currReportId = currReportId + 1

                        End Select
                    Case XmlNodeType.EndElement
                        'Decrement the depth counter if they want the menu group that we're rendering from 

                        Select Case tr.Name
                            Case "Menu"
                                ' Keeps the count from going negative on an unmatched end tag.
                                If (currReportId > 0) Then
                                    currReportId = currReportId - 1
                                End If
                        End Select

                End Select
            End While
        Finally
            If Not tr Is Nothing Then
                tr.Close()
            End If
        End Try

        ' An empty string means no top-level Menu passed its Requires.
        Return sbBuffer.ToString

    End Function

    ''' <summary>
    ''' Appends the filtered menu tree to parentMenu as nested MenuGroup objects. Each visible Menu
    ''' becomes an item with its own subgroup, and each visible entry is followed by a disabled
    ''' separator item. Labels escape apostrophes as \' for client script. Item and group IDs come
    ''' from GetUniqueID.
    ''' </summary>
    Public Shared Sub RenderFromFile(ByVal filename As String, ByRef parentMenu As ALSARO.WebControls.Navigation.MenuGroup, ByRef thePage As CustomPage)
        'must come from physical path
        Dim currentSub As ALSARO.WebControls.Navigation.MenuGroup
        Dim newSub As ALSARO.WebControls.Navigation.MenuGroup
        ' Stack of groups from parentMenu down to the group now receiving items. A count of 1
        ' means items go straight into parentMenu, which makes them top-level entries.
        Dim previousSubs As New Stack()
        ' Saved hidden-Menu counts, one per open visible Menu, restored when that Menu closes.
        Dim hiddenDepths As New Stack()
        Dim tr As XmlTextReader = Nothing

        previousSubs.Push(parentMenu)
        currentSub = parentMenu

        ' Number of hidden Menus currently open inside the nearest visible Menu. Their end tags
        ' must not pop a group.
        Dim currentDepth As Integer = 0
        Dim SavedBottomMenu As ALSARO.WebControls.Navigation.MenuItem

        'var to contain config user information
        Dim cu_config As ConfigUser
        ' Same fallback as the table renderer: on any lookup failure a default ConfigUser supplies
        ' the user name and custom reports.
        Try
            cu_config = ConfigUser.GetOne([Global].CurrentUser.siteID, [Global].CurrentUser.userName, [Global].CurrentUser.isAdmin)
        Catch
            cu_config = New ConfigUser()
        End Try


        Try

            Dim l_FileContents As String = ""
            SyncLock loadlocker
                l_FileContents = CType(thePage.Cache(WebSiteConstants.PhysicalAppPath & filename), String)

                If l_FileContents Is Nothing Then
                    Dim sr As New StreamReader(WebSiteConstants.PhysicalAppPath & filename)
                    l_FileContents = sr.ReadToEnd()
                    sr.Close()

                    Dim key As New CacheDependency(WebSiteConstants.PhysicalAppPath & filename)

                    thePage.Cache.Insert(WebSiteConstants.PhysicalAppPath & filename, l_FileContents, key)
                End If
            End SyncLock

            ' The reader is built from the cached text with no resolver, and whitespace nodes are
            ' skipped.
            tr = New XmlTextReader(New StringReader(l_FileContents))
            tr.XmlResolver = Nothing
            tr.WhitespaceHandling = WhitespaceHandling.None
            Dim displayEnabled As Boolean
            'We'll loop thru until we match the first thing passed in
            While (tr.Read)
                ' Visibility is reset for each node. Items inside a hidden Menu are judged on
                ' their own Requires and, if shown, are added to the enclosing visible group.
                displayEnabled = True
                Select Case tr.NodeType
                    Case XmlNodeType.Element
                        'Check for requirements
                        Dim req As String = tr.GetAttribute("Requires")

                        ' Comma-separated tokens, uppercased but not trimmed and ANDed. Unknown
                        ' tokens have no effect.
                        If Not (req Is Nothing) AndAlso (req.Length > 0) Then

                            Dim rArr() As String
                            Dim rstr As String
                            Dim r_arr() As Char = {","c}
                            rArr = req.Split(r_arr)
                            For Each rstr In rArr
                                Dim tmpreq As String = rstr.ToUpper
                                Select Case tmpreq
                                    Case "MARKETINGPRIVILEDGES"
                                        If Not RalveLia.Config.AppConfigFile.Settings.AllowMarketing Then
                                            displayEnabled = False
                                        End If
                                    Case "SITEADMIN"
                                        If (Not [Global].CurrentUser.isAdmin And Not [Global].CurrentUser.isSiteOwner) Then
                                            displayEnabled = False
                                        End If
                                    Case "ENT"
                                        If (Not Licensing.IsLicenseActivated Or Licensing.Functionality <> FunctionalityKeyType.Enterprise) Then
                                            displayEnabled = False
                                        End If
                                    Case "ADMIN"
                                        If (Not [Global].CurrentUser.isAdmin) Then
                                            displayEnabled = False
                                        End If
                                    Case "ACTIVATED"
                                        If Not Licensing.IsLicenseActivated Then
                                            displayEnabled = False
                                        End If
                                End Select
                            Next
                        End If

                        Select Case tr.Name
                            Case "MenuSetup"

                            Case "Menu"
                                If displayEnabled Then
                                    ' The hidden Menus open around this one are set aside until
                                    ' its end tag, so the count holds only those inside it.
                                    hiddenDepths.Push(currentDepth)
                                    currentDepth = 0
                                    ' A stack holding only parentMenu means this Menu is top
                                    ' level. It gets the main menu styles and no arrow icons.
                                    If (previousSubs.Count = 1) Then
                                        'TopLevel Menu
                                        SavedBottomMenu = currentSub.Items.Add
                                        SavedBottomMenu.Label = tr.GetAttribute("Text").Replace("'", "\'")
                                        SavedBottomMenu.CssClass = "mainmenuitem"
                                        SavedBottomMenu.CssClassOver = "mainmenuitemover"
                                        ' The subgroup receives the Menu's children once it is
                                        ' pushed below. Its ID makes it addressable on the client.
                                        newSub = SavedBottomMenu.AddSubGroup
                                        newSub.ID = "i_" + GetUniqueID().ToString
                                        ' A disabled separator follows the Menu's own entry in its
                                        ' parent group.
                                        SavedBottomMenu = currentSub.Items.Add
                                        SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                        SavedBottomMenu.CssClass = "menubreak"
                                        SavedBottomMenu.CssClassOver = "menubreak"
                                        SavedBottomMenu.IsDisabled = True
                                        previousSubs.Push(newSub)
                                        currentSub = newSub
                                    Else
                                        SavedBottomMenu = currentSub.Items.Add
                                        SavedBottomMenu.Label = tr.GetAttribute("Text").Replace("'", "\'")
                                        SavedBottomMenu.RightIcon = "wccmenu-blackarrow.gif"
                                        SavedBottomMenu.RightIconOver = "wccmenu-whitearrow.gif"
                                        newSub = SavedBottomMenu.AddSubGroup
                                        newSub.ID = "i_" + GetUniqueID().ToString
                                        ' Group styles encode depth. When the stack holds
                                        ' parentMenu, a top group and one subgroup (count 3), the
                                        ' new group gets "submenu1". At count 2 it gets plain
                                        ' "submenu".
                                        If (previousSubs.Count > 2) Then
                                            newSub.CssClass = "submenu" + (previousSubs.Count - 2).ToString
                                        Else
                                            newSub.CssClass = "submenu"
                                        End If

                                        ' Shifts where the flyout opens relative to its parent
                                        ' item.
                                        newSub.ExpandOffsetX = -3
                                        newSub.ExpandOffsetY = 3

                                        SavedBottomMenu = currentSub.Items.Add
                                        SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                        SavedBottomMenu.CssClass = "menubreak"
                                        SavedBottomMenu.CssClassOver = "menubreak"
                                        SavedBottomMenu.IsDisabled = True

                                        previousSubs.Push(newSub)
                                        currentSub = newSub
                                    End If
                                Else
                                    ' A hidden Menu only raises the count, so its end tag is
                                    ' recognised later and leaves the group stack untouched.
                                    currentDepth = currentDepth + 1
                                End If
                            ' Items go into currentSub, the group on top of previousSubs.
                            Case "MenuItem"
                                If displayEnabled Then
                                    SavedBottomMenu = currentSub.Items.Add
                                    SavedBottomMenu.Label = tr.GetAttribute("Text").Replace("'", "\'")
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    ' [Username] is replaced with the encoded configured user
                                    ' name, or removed if that name is Nothing. The path is
                                    ' prefixed with the virtual application root.
                                    SavedBottomMenu.URL = WebSiteConstants.VirtualAppPath & tr.GetAttribute("URL").Replace("[Username]", UrlEncodeValue(cu_config.UserName))

                                    ' Each visible item is followed by a disabled separator item.
                                    SavedBottomMenu = currentSub.Items.Add
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    SavedBottomMenu.CssClass = "menubreak"
                                    SavedBottomMenu.CssClassOver = "menubreak"
                                    SavedBottomMenu.IsDisabled = True

                                End If
                            ' Adds a disabled, non-navigating heading row with its own style and
                            ' no trailing separator.
                            Case "MenuSubHeading"
                                'okay, maybe this should be obsoleted, if possible
                                If displayEnabled Then
                                    SavedBottomMenu = currentSub.Items.Add
                                    SavedBottomMenu.Label = tr.GetAttribute("Text").Replace("'", "\'")
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    SavedBottomMenu.URL = ""
                                    SavedBottomMenu.CssClass = "subItemHeading"
                                    SavedBottomMenu.CssClassOver = "subItemHeading"
                                    SavedBottomMenu.IsDisabled = True

                                End If
                            Case "ReportMenuItem"
                                If displayEnabled Then
                                    ' Falls back to Text when ReportName is absent or empty. Only
                                    ' the name is URL-encoded, not ReportType.
                                    Dim reportName As String = tr.GetAttribute("ReportName")
                                    If reportName Is Nothing OrElse reportName.Length = 0 Then
                                        reportName = tr.GetAttribute("Text")
                                    End If
                                    ' The path here is relative. The application root is prepended
                                    ' when the URL is assigned.
                                    Dim reportString As String = String.Format("Client/Reports/frmViewReports.aspx?ReportType={0}&subReportName={1}", tr.GetAttribute("ReportType"), HttpUtility.UrlEncode(reportName))
                                    SavedBottomMenu = currentSub.Items.Add
                                    SavedBottomMenu.Label = tr.GetAttribute("Text").Replace("'", "\'")
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    SavedBottomMenu.URL = WebSiteConstants.VirtualAppPath & reportString

                                    SavedBottomMenu = currentSub.Items.Add
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    SavedBottomMenu.CssClass = "menubreak"
                                    SavedBottomMenu.CssClassOver = "menubreak"
                                    SavedBottomMenu.IsDisabled = True

                                End If

                            Case "MenuBreak"
                                'Just a little placeholder for the next one.....the designers wanted an option to make it bold
                                If displayEnabled Then
                                    SavedBottomMenu = currentSub.Items.Add()
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    ' Only the exact lowercase string "true" selects the dark
                                    ' style. Any other value or a missing attribute gives the
                                    ' normal separator.
                                    If (tr.GetAttribute("Bold") = "true") Then
                                        SavedBottomMenu.CssClass = "menubreakdark"
                                        SavedBottomMenu.CssClassOver = "menubreakdark"
                                    Else
                                        SavedBottomMenu.CssClass = "menubreak"
                                        SavedBottomMenu.CssClassOver = "menubreak"
                                    End If
                                    SavedBottomMenu.IsDisabled = True
                                End If

                            ' A help item runs client script instead of navigating. It has no URL,
                            ' only ClientSideOnClick.
                            Case "HelpMenuItem"
                                If displayEnabled Then
                                    SavedBottomMenu = currentSub.Items.Add()
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    SavedBottomMenu.Label = tr.GetAttribute("Text").Replace("'", "\'")
                                    SavedBottomMenu.ClientSideOnClick = "Javascript:BringUpHelp('" & CustomPage.HelpString & "?page=" & System.Web.HttpUtility.UrlEncode(tr.GetAttribute("Topic")) & "')"
                                    SavedBottomMenu = currentSub.Items.Add()
                                    SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                    SavedBottomMenu.CssClass = "menubreak"
                                    SavedBottomMenu.CssClassOver = "menubreak"
                                    SavedBottomMenu.IsDisabled = True

                                End If

                            Case "CustomReportsPlaceholder"
                                If displayEnabled Then
                                    ' With no custom reports, a disabled notice entry and its
                                    ' separator are added instead.
                                    If (cu_config.CustomReports.Count = 0) Then
                                        SavedBottomMenu = currentSub.Items.Add()
                                        SavedBottomMenu.Label = "No custom reports defined"
                                        SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                        SavedBottomMenu.IsDisabled = True
                                        SavedBottomMenu = currentSub.Items.Add
                                        SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                        SavedBottomMenu.CssClass = "menubreak"
                                        SavedBottomMenu.CssClassOver = "menubreak"
                                        SavedBottomMenu.IsDisabled = True
                                    Else
                                        For Each r As ConfigReport In cu_config.CustomReports
                                            SavedBottomMenu = currentSub.Items.Add()
                                            ' The name is HTML-encoded for display, then
                                            ' backslashes and apostrophes are escaped so the label
                                            ' survives inside a single-quoted script string.
                                            SavedBottomMenu.Label = HttpUtility.HtmlEncode(r.subReportName).Replace("\", "\\").Replace("'", "\'")
                                            SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                            ' The query-string value goes through UrlEncodeValue,
                                            ' so apostrophes become %27 as well.
                                            SavedBottomMenu.URL = WebSiteConstants.VirtualAppPath & "Client/Reports/frmViewReports.aspx?Custom=True&ReportType=Custom&subReportName=" & UrlEncodeValue(r.subReportName)
                                            SavedBottomMenu = currentSub.Items.Add
                                            SavedBottomMenu.ID = "i_" + GetUniqueID().ToString
                                            SavedBottomMenu.CssClass = "menubreak"
                                            SavedBottomMenu.CssClassOver = "menubreak"
                                            SavedBottomMenu.IsDisabled = True

                                        Next
                                    End If
                                End If
                        End Select
                    ' Only Menu end tags change the group stack or the hidden count.
                    Case XmlNodeType.EndElement
                        'Decrement the depth counter if they want the menu group that we're rendering from 
                        Select Case tr.Name
                            Case "Menu"
                                ' A hidden Menu is closing, so the current group stays the same.
                                If (currentDepth > 0) Then
                                    currentDepth = currentDepth - 1
                                Else
                                    ' The visible Menu that owns currentSub is closing. Its group
                                    ' is popped, and the group beneath it becomes the target
                                    ' again.
                                    previousSubs.Pop() 'Get rid of the top one....
                                    currentSub = CType(previousSubs.Peek, ALSARO.WebControls.Navigation.MenuGroup) 'Now or next one is the current one. (can't get 0 cuz we're working with the top level menu)
                                    ' Restores how many hidden Menus were open around the closed
                                    ' one, which was saved when its start tag pushed the count.
                                    currentDepth = CInt(hiddenDepths.Pop())
                                End If
                        End Select

                End Select
            End While
        Finally
            ' The reader is closed on both normal and failing exits. Groups added before a failure
            ' stay attached to parentMenu.
            If Not tr Is Nothing Then
                tr.Close()
            End If
        End Try

    End Sub
#End Region

End Class
End Namespace

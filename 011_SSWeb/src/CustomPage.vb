' Supplies a base ASP.NET page class that other pages inherit for branding, per-page messages and
' access control. Shared properties derive the product name from license state, the version from
' the executing assembly and a help base address from the functionality level. Instance properties
' keep the title, domain title and message texts in ViewState, so they survive postbacks of the
' same page. GetTemplateItem reads an HTML template from session state and substitutes these
' values into its placeholders. The Init handler redirects to the login page, before any page
' work, when the path is in a protected area and the user lacks rights.
Imports EvbeDex
Imports RalveLia.Config

Namespace SSWeb

    Public Class CustomPage

        Inherits System.Web.UI.Page

#Region " System App Version and Constants "

        Public Shared ReadOnly Property ApplicationFriendlyName() As String
            Get
                ' Any exception while reading license state falls back to the unlicensed label.
                Try
                    ' The FreeKey case is tested before the general activated case, so an
                    ' activated free key never shows the licensed product name.
                    If IsLicenseActivated And CurrentLicenseKey = FreeKey Then
                        Return "RalveLia&#8482; Professional Edition"
                    ElseIf IsLicenseActivated Then
                        ' Swaps the plain-text "(tm)" marker in the licensed product name for the
                        ' HTML trademark entity, since the result is written into pages as HTML.
                        Return ProductLicense.ProductName.Replace("(tm)", "&#8482;")
                    Else
                        Return "RalveLia&#8482; (unlicensed)"
                    End If
                Catch
                    Return "RalveLia&#8482; (unlicensed)"
                End Try
            End Get
        End Property

        Public Shared ReadOnly Property ApplicationID() As String
            Get
                Return "RalveLia"
            End Get
        End Property

        Public Shared ReadOnly Property ApplicationVersion() As String
            Get
                Return System.Reflection.Assembly.GetExecutingAssembly.GetName(False).Version.ToString(3)
            End Get
        End Property

        Public Shared ReadOnly Property ApplicationFullVersion() As String
            Get
                Return System.Reflection.Assembly.GetExecutingAssembly.GetName(False).Version.ToString(4)
            End Get
        End Property

        Public Shared ReadOnly Property HelpVersion() As String
            Get
                Return "v2.6x"
            End Get
        End Property

        Public Shared ReadOnly Property HelpString() As String
            Get
                ' Only Professional and Enterprise have a base address; for any other
                ' functionality value the getter ends without a Return and yields Nothing, which
                ' string concatenation in callers treats as empty.
                If Functionality = FunctionalityKeyType.Professional Then
                    ' The help version is path-encoded because it is placed as a path segment of
                    ' the address.
                    Return "http://www.exampleware.example/Help/Ralvelia/PRO/" & System.Web.HttpUtility.UrlPathEncode(HelpVersion) & "/default.asp"
                ElseIf Functionality = FunctionalityKeyType.Enterprise Then
                    Return "http://www.exampleware.example/Help/Ralvelia/ENT/" & System.Web.HttpUtility.UrlPathEncode(HelpVersion) & "/default.asp"
                End If
            End Get
        End Property

#End Region

#Region " Get Page Title, Tip Text, etc. "

        Public ReadOnly Property ApplicationTitleString() As String
            Get
                ' The shape is friendly name, " - v.", three-part version, " - ", page title; for
                ' example "Name - v.1.2.3 - Sites".
                Return ApplicationFriendlyName & " - v." & ApplicationVersion & " - " & Title
            End Get
        End Property

        Public Property Title() As String
            Get
                ' Kept in ViewState so a title set on first load is still there on postback; CStr
                ' of a missing entry gives Nothing.
                Return CStr(ViewState("___Title"))
            End Get
            Set(ByVal Value As String)
                ViewState("___Title") = Value
            End Set
        End Property

        Public Property DomainTitle() As String
            Get
                Try
                    ' The domain title is computed once and then cached in ViewState; an empty
                    ' cached value counts as unset and triggers a new lookup.
                    If CStr(ViewState("___DomainTitle")) Is Nothing OrElse CStr(ViewState("___DomainTitle")) = "" Then
                        ' With no current user nothing is computed, and the getter returns
                        ' whatever is stored, possibly Nothing.
                        If Not CurrentUser Is Nothing Then
                            Dim CurrentSiteID As String = CurrentUser.siteID
                            ' Only a non-empty site ID other than "admin" (in any letter case) is
                            ' looked up as a numeric site; an empty ID or "admin" gives the fixed
                            ' "Administration" label.
                            If (Not CurrentSiteID Is Nothing) AndAlso (CurrentSiteID <> "") AndAlso CurrentSiteID.ToLower <> "admin" Then
                                ' CInt throws on a non-numeric site ID and the lookup may also
                                ' throw; both land in the Catch, which stores an empty string, so
                                ' the next read tries again.
                                ViewState("___DomainTitle") = ConfigSite.GetOne(CInt(CurrentSiteID)).Name
                            Else
                                CurrentSiteID = ""
                                ViewState("___DomainTitle") = "Administration"
                            End If
                        End If
                    End If
                Catch
                    ViewState("___DomainTitle") = ""
                End Try
                Return CStr(ViewState("___DomainTitle"))
            End Get
            Set(ByVal Value As String)
                ViewState("___DomainTitle") = Value
            End Set
        End Property

        Public Property ErrorText() As String
            Get
                ' A missing entry reads as String.Empty rather than Nothing, so callers can test
                ' Length directly, as GetTemplateItem does.
                If ViewState("___ErrorText") Is Nothing Then Return String.Empty
                Return CStr(ViewState("___ErrorText"))
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    ViewState("___ErrorText") = String.Empty
                Else
                    ' Text is trimmed when stored, and Nothing is stored as String.Empty.
                    ViewState("___ErrorText") = Value.Trim
                End If
            End Set
        End Property

        Public Property TipText() As String
            Get
                If ViewState("___TipText") Is Nothing Then Return String.Empty
                Return CStr(ViewState("___TipText"))
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    ViewState("___TipText") = String.Empty
                Else
                    ViewState("___TipText") = Value.Trim
                End If
            End Set
        End Property

        Public Property ResultSuccess() As String
            Get
                If ViewState("___ResultSuccess") Is Nothing Then Return String.Empty
                Return CStr(ViewState("___ResultSuccess"))
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    ViewState("___ResultSuccess") = String.Empty
                Else
                    ' Success and failure messages exclude each other: non-blank success text
                    ' clears any stored failure, while blank or whitespace-only text leaves it.
                    ' For example, setting ResultFailure to "Save failed" and then ResultSuccess
                    ' to "Saved" leaves only "Saved".
                    ViewState("___ResultSuccess") = Value.Trim
                    If Value.Trim.Length > 0 Then
                        ViewState("___ResultFailure") = String.Empty
                    End If
                End If
            End Set
        End Property

        Public Property ResultFailure() As String
            Get
                If ViewState("___ResultFailure") Is Nothing Then Return String.Empty
                Return CStr(ViewState("___ResultFailure"))
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    ViewState("___ResultFailure") = String.Empty
                Else
                    ' Mirrors ResultSuccess: non-blank failure text clears the success message.
                    ViewState("___ResultFailure") = Value.Trim
                    If Value.Trim.Length > 0 Then
                        ViewState("___ResultSuccess") = String.Empty
                    End If
                End If
            End Set
        End Property

        ''' <summary> The Server Time or correct Site Time, depending on the admin/non-admin status of the current user </summary>
        Public ReadOnly Property ServerTimeString() As String
            Get
                ' The default is local server time marked as on the server; it is returned
                ' unchanged unless the user has a numeric, non-zero site ID.
                Dim AssignedServerTime As String = Date.Now.ToString("ddd, dd MMM yyyy h':'mm':'ss tt 'On Server' ")
                Try
                    ' CDbl throws for an empty or non-numeric site ID such as "admin", and the
                    ' Catch then returns the server time, so only site users get their site's
                    ' zone.
                    If CDbl(CurrentUser.siteID) <> 0 Then
                        'This is a site user, determine the name of the site, open the properties, and return the correct value.
                        Dim settings As ConfigSiteSettings = ConfigSiteSettings.GetOne(CInt(CurrentUser.siteID))
                        Dim mytzlist As New TimeZoneList
                        ' The site's time zone is a minute offset from UTC; an offset of -300
                        ' turns 15:00 UTC into 10:00, shown without the "On Server" suffix.
                        Dim offset As Integer = TimeZoneList.GetOne(settings.TimeZoneID).MinuteOffset
                        Dim tempDate As Date = DateAdd(DateInterval.Minute, offset, Date.Now.ToUniversalTime)
                        AssignedServerTime = tempDate.ToString("ddd, dd MMM yyyy h':'mm':'ss tt")
                    End If

                Catch ex As Exception
                    Return AssignedServerTime
                End Try
                Return AssignedServerTime
            End Get
        End Property

#End Region

#Region " Render HTML Template "

        ''' <summary>
        ''' Expects a string template in session state under itemName; if the entry is missing, CStr
        ''' gives Nothing and the first Replace fails. Each placeholder handled here is replaced
        ''' either with markup or with an empty string.
        ''' </summary>
        Public Function GetTemplateItem(ByVal itemName As String)
            Dim theItem As String = CStr(Page.Session(itemName))
            If Not (Title = "") Then
                theItem = theItem.Replace("##TITLE##", "<div class='titletext'><font size=3>" & Title & "</font></div>")
            Else
                theItem = theItem.Replace("##TITLE##", "")
            End If
            If Not (DomainTitle = "") Then
                theItem = theItem.Replace("##DOMAINTITLE##", "<div class='domaintext'><font size=2>" & DomainTitle & "</font></div>")
            Else
                theItem = theItem.Replace("##DOMAINTITLE##", "")
            End If
            Dim tempText As New System.Text.StringBuilder
            ' The tip area is built in a fixed order: tip, then success or failure (success wins
            ' if both are set), then error text; an empty builder clears the placeholder.
            If TipText.Length > 0 Then _
                tempText.AppendFormat("<div class='tiptext' align=justify><FONT size=2 align=justify>{0}</FONT></div>", TipText)
            If ResultSuccess.Length > 0 Then
                tempText.AppendFormat("<div class='tiptextsuccess' align=justify><FONT size=2 align=justify>{0}</FONT></div>", ResultSuccess)
            ElseIf ResultFailure.Length > 0 Then
                tempText.AppendFormat("<div class='tiptextfailure' align=justify><FONT size=2 align=justify>{0}</FONT></div>", ResultFailure)
            End If
            If ErrorText.Length > 0 Then
                tempText.AppendFormat("<div class='errortext' align=justify><FONT size=2 align=justify>{0}</FONT></div>", ErrorText)
            End If
            theItem = theItem.Replace("##TIPTEXT##", tempText.ToString)
            ' ServerTimeString is read on each call, so the time shown is the render time.
            theItem = theItem.Replace("##SERVERTIME##", ServerTimeString)
            Dim tempPageName As String = Request.FilePath
            ' Strips the virtual application path prefix to get an app-relative path, for example
            ' "/app" and "/app/Admin/frmX.aspx" give "/Admin/frmX.aspx"; FilePath must be at least
            ' as long as the prefix or Substring throws.
            tempPageName = tempPageName.Substring(Utility.WebSiteConstants.VirtualAppPathNS.Length)
            ' The report viewer page is keyed by its title, so the help topic follows the report
            ' shown; every other page is keyed by its bare file name, passed through UrlPathEncode
            ' twice.
            If tempPageName.ToLower = "/client/reports/frmviewreports.aspx" Then
                theItem = theItem.Replace("##HELPPAGELINK##", HelpString & "?page=" & Server.UrlEncode(Title))
            Else
                theItem = theItem.Replace("##HELPPAGELINK##", HelpString & "?page=" & Server.UrlPathEncode(Server.UrlPathEncode(IO.Path.GetFileName(tempPageName))))
            End If
            Return theItem
        End Function

#End Region


        ''' <summary>
        ''' Runs on the Init event of every derived page, before load. Paths are compared
        ''' case-insensitively against the Client and Admin areas under the virtual path, and pages
        ''' outside both areas are not checked.
        ''' </summary>
        Public Sub OnInit_InitialHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
            If Request.Url.AbsolutePath.ToLower.StartsWith((Utility.WebSiteConstants.VirtualAppPath & "Client").ToLower) Then
                ' Client pages need a logged-in user with a site ID; Admin pages below need a
                ' logged-in administrator.
                If Not CurrentUser.IsLoggedIn Or CurrentUser.siteID.Length = 0 Then
                    Response.Redirect(Utility.WebSiteConstants.VirtualAppPath & "login.aspx")
                End If
            ElseIf Request.Url.AbsolutePath.ToLower.StartsWith((Utility.WebSiteConstants.VirtualAppPath & "Admin").ToLower) Then
                If Not CurrentUser.IsLoggedIn Or Not CurrentUser.isAdmin Then
                    Response.Redirect(Utility.WebSiteConstants.VirtualAppPath & "login.aspx")
                End If
            End If
        End Sub

    End Class
End Namespace

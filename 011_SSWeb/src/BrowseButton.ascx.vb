Imports SSWeb.Utility

Namespace SSWeb
Public Class BrowseButton
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Property Text As String
        Get
            Return BrowseLocation.Text
        End Get
        Set(ByVal Value As String)
            BrowseLocation.Text = Value
        End Set
    End Property
    Property Enabled As Boolean
        Get
            Return BrowseLocation.Enabled
        End Get
        Set(ByVal Value As Boolean)
            BrowseLocation.Enabled = Value
            ' Disabling also disables the label that holds the Browse link. The getter reads only
            ' the text box, so the two can drift apart if the label is changed elsewhere.
            BrowseButtonLabel.Enabled = Value
        End Set
    End Property

    Property Width As System.Web.UI.WebControls.Unit
        Get
            Return BrowseLocation.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            BrowseLocation.Width = Value
        End Set
    End Property

    ''' <summary>
    ''' Missing or empty form names fall back to "Form1", and that default is written back into
    ''' ViewState. The name becomes the first part of the client-side path to the text box in the
    ''' Browse link.
    ''' </summary>
    Public Property FormName As String
        Get
            If ViewState("___FormName___") Is Nothing Or ViewState("___FormName___") = "" Then ViewState("___FormName___") = "Form1"
            Return CStr(ViewState("___FormName___"))
        End Get
        Set(ByVal Value As String)
            ViewState("___FormName___") = Value
        End Set
    End Property

    Public Property ServerIP As String
        Get
            ' A missing value is stored back as an empty string, so callers always get a String
            ' rather than Nothing. An empty ServerIP hides the Browse link.
            If ViewState(Me.UniqueID & "___ServerIP___") Is Nothing Or ViewState(Me.UniqueID & "___ServerIP___") = "" Then ViewState(Me.UniqueID & "___ServerIP___") = ""
            Return CStr(ViewState(Me.UniqueID & "___ServerIP___"))
        End Get
        Set(ByVal Value As String)
            ViewState(Me.UniqueID & "___ServerIP___") = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The function name is suffixed with UniqueID, with ':' and '$' turned into '_', so each
        ' control on a page gets its own JavaScript function. For example, Panel1$Browse1 gives
        ' show_browsePanel1_Browse1. The braces come in through {2} and {3} because literal braces
        ' would be read as format placeholders. The popup receives the current path, the server
        ' and the location of the field to fill.
        scriptFunc.Text = String.Format("{4}<SCRIPT language=javascript>{4}" & _
                                    "  function show_browse{0}(formloc, caldate, server) {4}" & _
                                    "  {2}{4}" & _
                                    "    {4}" & _
                                    "    nWindow = window.open(""{1}Components/BrowseForm.aspx?path=""+caldate+""&server=""+server+""&formloc=""+formloc, ""PopupCalendar"", ""toolbar=0,width=250,height=300,resizable=1""); {4}" & _
                                    "  {3}{4}" & _
                                    "</SCRIPT>{4}", Me.UniqueID.Replace(CChar(":"), CChar("_")).Replace(CChar("$"), CChar("_")), WebSiteConstants.VirtualAppPath, "{", "}", System.Environment.NewLine)
        ' With no server there is nothing to browse, so no link is rendered.
        If ServerIP = "" Then
            BrowseButtonLabel.Text = ""
        Else
            ' The onclick passes 'FormName.id_BrowseLocation' as a string and that element's
            ' current value as the starting path. This relies on the text box's client name being
            ' the sanitized UniqueID plus "_BrowseLocation". ServerIP is concatenated into the
            ' script as is.
            BrowseButtonLabel.Text = String.Format("<a href=""#"" id=""{2}_DateDropdownButton"" onclick=""show_browse{2}('{0}.{2}_BrowseLocation', {0}.{2}_BrowseLocation.value, '" & ServerIP & "'); return false;""  name=""{2}_DateDropdownButton"" class=""button"">Browse</A>", _
                                               FormName, WebSiteConstants.VirtualAppPath, Me.UniqueID.Replace(CChar(":"), CChar("_")).Replace(CChar("$"), CChar("_")))
        End If

    End Sub


End Class
End Namespace

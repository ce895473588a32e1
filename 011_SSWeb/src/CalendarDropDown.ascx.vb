Imports SSWeb.Utility

Namespace SSWeb
Public Class CalendarDropDown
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The function name carries the sanitized UniqueID, so several calendars can share one
        ' page. Braces come in through {2} and {3} because they cannot appear literally in a
        ' format string.
        scriptFunc.Text = String.Format("{4}<SCRIPT language=javascript>{4}" & _
                                  "  function show_calendar{0}(formloc, caldate) {4}" & _
                                  "  {2}{4}" & _
                                  "    caldate = caldate.replace(""/"","".""); {4}" & _
                                  "    nWindow = window.open(""{1}Calendar/frmPopupCalendar.aspx?date=""+caldate+""&formloc=""+formloc, ""PopupCalendar"", ""toolbar=0,width=255,height=250,resizable=0""); {4}" & _
                                  "  {3}{4}" & _
                                  "</SCRIPT>{4}", Me.UniqueID.Replace(CChar(":"), CChar("_")).Replace(CChar("$"), CChar("_")), WebSiteConstants.VirtualAppPath, "{", "}", System.Environment.NewLine)

        ' The click passes the text box's form path and its current value to the popup. The
        ' mouseover and mouseout handlers swap the image through its name, which is built from the
        ' same sanitized UniqueID.
        lblDate.Text = String.Format("<a onclick=""show_calendar{2}('{0}.{2}_txtDate', {0}.{2}_txtDate.value)""  onmouseover='document[""{2}_DateDropdownButtonImg""].src = ""{1}images/BTN-calenderdrop-h.gif""; return true;'  onmouseout='document[""{2}_DateDropdownButtonImg""].src = ""{1}images/BTN-calenderdrop-n.gif""; return true;'  name=""{2}_DateDropdownButton""><IMG align=""absmiddle"" name=""{2}_DateDropdownButtonImg"" src=""{1}images/BTN-calenderdrop-n.gif"" border=""0""></A>", FormName, WebSiteConstants.VirtualAppPath, Me.UniqueID.Replace(CChar(":"), CChar("_")).Replace(CChar("$"), CChar("_")))
        ' Re-running the setter copies the current or posted-back text into lblStaticDate and
        ' applies the min/max blanking on every load.
        DateValue = DateValue
    End Sub


    Property FormName As String
        Get
            If ViewState("___FormName___") Is Nothing Or ViewState("___FormName___") = "" Then ViewState("___FormName___") = "Form1"
            Return CStr(ViewState("___FormName___"))
        End Get
        Set(ByVal Value As String)
            ViewState("___FormName___") = Value
        End Set
    End Property


    Property DateValue As String
        Get
            Return txtDate.Text
        End Get
        Set(ByVal Value As String)
            ' The minimum and maximum dates mean "no date": the box is cleared and the static
            ' label shows [No Date]. The comparison uses the short date format of the current
            ' culture.
            If Value = Date.MinValue.ToShortDateString Or Value = Date.MaxValue.ToShortDateString Then
                txtDate.Text = ""
                lblStaticDate.Text = "[No Date]"
            Else
                txtDate.Text = Value
                lblStaticDate.Text = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Switches between the editable box with its calendar button and the read-only static label.
    ''' The getter reports only the text box's Enabled state.
    ''' </summary>
    Property Enabled As Boolean
        Get
            Return txtDate.Enabled
        End Get
        Set(ByVal Value As Boolean)
            txtDate.Enabled = Value
            txtDate.Visible = Value
            lblDate.Visible = Value
            lblStaticDate.Visible = Not Value
        End Set
    End Property

End Class
End Namespace

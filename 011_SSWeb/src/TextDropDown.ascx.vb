Option Explicit On 

Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class TextDropDown
    Inherits System.Web.UI.UserControl


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ChrW(58) ":" and ChrW(36) "$" in UniqueID are replaced with "_" to make a per-instance
        ' function name. The braces are passed in as {2} and {3} because literal braces would be
        ' read as format placeholders, and {4} inserts line breaks.
        scriptFunc.Text = String.Format("{4}<SCRIPT language=javascript>{4}  function show_PopupList{0}(formloc, caldate) {4}  {2}{4}     {4}    nWindow = window.open(""{1}Components/frmPopupList.aspx?value=""+caldate+""&formloc=""+formloc, ""PopupList"", ""toolbar=0,width=255,height=250,resizable=0""); {4}  {3}{4}</SCRIPT>{4}", Me.UniqueID.Replace(Microsoft.VisualBasic.ChrW(58), Microsoft.VisualBasic.ChrW(95)).Replace(Microsoft.VisualBasic.ChrW(36), Microsoft.VisualBasic.ChrW(95)), SSWeb.Utility.WebSiteConstants.VirtualAppPath, "{", "}", System.Environment.NewLine)
        ' The click passes the text box's form path, for example Form1.ctl0_txtWord, and its
        ' current value to the popup function. The hover handlers swap the button image between
        ' its -h and -n versions.
        lblDate.Text = String.Format("<a onclick=""show_PopupList{2}('{0}.{2}_txtWord', {0}.{2}_txtWord.value)""  onmouseover='document[""{2}_DateDropdownButtonImg""].src = ""{1}images/BTN-calenderdrop-h.gif""; return true;'  onmouseout='document[""{2}_DateDropdownButtonImg""].src = ""{1}images/BTN-calenderdrop-n.gif""; return true;'  name=""{2}_DateDropdownButton""><IMG align=""absmiddle"" name=""{2}_DateDropdownButtonImg"" src=""{1}images/BTN-calenderdrop-n.gif"" border=""0""></A>", Me.FormName, SSWeb.Utility.WebSiteConstants.VirtualAppPath, Me.UniqueID.Replace(Microsoft.VisualBasic.ChrW(58), Microsoft.VisualBasic.ChrW(95)).Replace(Microsoft.VisualBasic.ChrW(36), Microsoft.VisualBasic.ChrW(95)))


        Me.txtWord = Me.txtWord

    End Sub

    Public Property FormName() As String
        Get
            ' An unset or empty form name falls back to "Form1" and is stored, so the generated
            ' script always has a form to refer to.
            If Me.ViewState("___FormName___") Is Nothing Or Me.ViewState("___FormName___") = "" Then
                Me.ViewState("___FormName___") = "Form1"
            End If
            Return CStr(Me.ViewState("___FormName___"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState("___FormName___") = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return Me.txtWord.Text
        End Get
        Set(ByVal Value As String)
            ' Date.MinValue or Date.MaxValue, written as short date strings, mean "no date". They
            ' clear the text box and show "[No Date]" in the static label.
            If Value = Date.MinValue.ToShortDateString Or Value = Date.MaxValue.ToShortDateString Then
                Me.txtWord.Text = ""
                Me.lblStaticDate.Text = "[No Date]"
            Else
                Me.txtWord.Text = Value
                Me.lblStaticDate.Text = Value
            End If
        End Set
    End Property

    Public Property Width() As System.Web.UI.WebControls.Unit
        Get
            Return Me.txtWord.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            Me.txtWord.Width = Value
            ' Only pixel widths also set Columns, at one column per 10 pixels. For example, 150px
            ' gives 15, and 155px gives 15.5, which CType rounds to 16.
            If Value.Type = UnitType.Pixel Then
                Me.txtWord.Columns = CType(Value.Value / 10, Integer)
            End If
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return Me.txtWord.Enabled
        End Get
        Set(ByVal Value As Boolean)
            ' Disabling also hides the text box and dropdown button and shows the static label
            ' instead. Enabling does the reverse.
            Me.txtWord.Enabled = Value
            Me.txtWord.Visible = Value
            Me.lblDate.Visible = Value
            Me.lblStaticDate.Visible = Not Value
        End Set
    End Property
End Class
End Namespace

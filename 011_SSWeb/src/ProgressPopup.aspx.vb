Option Explicit On 

Imports System.collections
Imports EvbeDex.WebControls
Imports RalveLia.Config

Namespace SSWeb
Public Class ProgressPopup
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected ProgressBarList1 As SSWeb.ProgressBarList
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The session key comes from the query string. On later requests without it, the key falls
        ' back to the value saved in ViewState.
        Dim sessvar As String = Request.QueryString("sessvar")
        If sessvar Is Nothing OrElse sessvar.Length = 0 Then
            sessvar = CType(Me.ViewState("sessvar"), String)
        End If
        Me.ViewState("sessvar") = sessvar
        Dim allDone As Boolean = True

        Dim dots As String = "<img height=18 align=absmiddle src=""" & SSWeb.Utility.WebSiteConstants.VirtualAppPath & "images/waiting.gif"">"

        ' A missing session entry is treated as an empty list. allDone then stays True and the
        ' close panel is shown.
        Dim scraperList As arraylist = CType(Session(sessvar), ArrayList)
        If scraperList Is Nothing Then scraperList = New ArrayList
        Dim names As ArrayList = New ArrayList
        Dim percents As ArrayList = New ArrayList
        Dim stext As ArrayList = New ArrayList

        Dim se As RalveLia.Config.SearchEngineScraper


        For Each se In scraperList
            names.Add(se.Name)
            If (se.Scraping) Then
                allDone = False
                ' Progress is matches found as a percentage of Depth, rounded with Math.Round. For
                ' example, 37 matches at depth 200 gives 18.5, which rounds to 18.
                percents.Add(CInt(Math.Round((se.MatchesFound * 100) / se.Depth)))
                stext.Add(dots)
            Else
                ' A scraper that is no longer scraping always shows 100 percent and "Done",
                ' whatever its match count.
                percents.Add(100)
                stext.Add("Done")
            End If
        Next

        ProgressBarList1.SetPercents("Gathering Data - Please Wait", CType(names.ToArray(GetType(String)), String()), CType(percents.ToArray(GetType(Integer)), Integer()), 200, CType(stext.ToArray(GetType(String)), String()))

        ' The refresh panel stays visible until every scraper has stopped. After that, the close
        ' panel replaces it.
        If allDone Then
            Me.RefreshPanel.Visible = False
            Me.ClosePanel.Visible = True

        Else
            RefreshPanel.Visible = True
        End If
    End Sub

End Class
End Namespace

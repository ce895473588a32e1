' Builds a one-month popup calendar from a "date" query-string value, or from the current time
' when that value is missing or unparseable. Page_Load calls CreateCalendar on every request.
' CreateCalendar sets the month and year labels and writes a day link into the existing cells of
' Table2. It then builds previous and next links that reload the same path with a shifted date and
' the original formloc value. Each day link passes its short date string to a client-side
' close_calendar function.
Namespace SSWeb
Public Class frmPopupCalendar
    Inherits System.Web.UI.Page

    'title for pop control
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrevMonth As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Table2 As System.Web.UI.WebControls.Table
    Protected WithEvents lblNextMonth As System.Web.UI.WebControls.Label
    Protected WithEvents Table3 As System.Web.UI.WebControls.Table

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        CreateCalendar()
    End Sub

    Private Sub CreateCalendar()
        Dim Dat As Object
        Dim CurrentDate As Date
        Dim NextMonth As Date
        Dim PrevMonth As Date
        Dim firstDayOfMonth As Date
        Dim DaysInCurrentMonth As Integer
        Dim StartDayOfWeek As Integer
        Dim LoopOut As Integer
        Dim LoopIn As Integer
        Dim fd As String

        'pass date in query string or use todays date
        Try
            ' A missing "date" parameter makes ToLower throw, and the catch falls back to Now.
            ' Dots are accepted as date separators and are turned back into slashes.
            fd = Request.QueryString("date").ToLower

            fd = fd.Replace(".", "/")

            If IsDate(fd) Then
                CurrentDate = CDate(fd)
            Else
                CurrentDate = Now
            End If

        Catch ex As Exception
            CurrentDate = Now
        End Try

        ' AddMonths clamps the day to the target month's length, so 31 January becomes 28 or 29
        ' February. Only the month and year of these values are used afterwards.
        NextMonth = CurrentDate.AddMonths(1)
        PrevMonth = CurrentDate.AddMonths(-1)

        ' This holds one more than the month's day count, because the loops stop when i reaches
        ' it. A 30-day month gives 31, so day 30 is the last one written.
        DaysInCurrentMonth = Date.DaysInMonth(CurrentDate.Year, CurrentDate.Month) + 1

        'The following line of code selects the proper start day
        Dim dd As New Date(CurrentDate.Year, CurrentDate.Month, 1)
        firstDayOfMonth = dd
        ' DayOfWeek runs from 0 for Sunday to 6, so Sunday is column 0 and day 1 lands in its
        ' weekday's column.
        Select Case firstDayOfMonth.DayOfWeek
            Case 7
                StartDayOfWeek = 0
            Case Else
                StartDayOfWeek = firstDayOfMonth.DayOfWeek
        End Select

        Select Case CurrentDate.Month
            Case "1"
                Label1.Text = "January"
            Case "2"
                Label1.Text = "February"
            Case "3"
                Label1.Text = "March"
            Case "4"
                Label1.Text = "April"
            Case "5"
                Label1.Text = "May"
            Case "6"
                Label1.Text = "June"
            Case "7"
                Label1.Text = "July"
            Case "8"
                Label1.Text = "August"
            Case "9"
                Label1.Text = "September"
            Case "10"
                Label1.Text = "October"
            Case "11"
                Label1.Text = "November"
            Case "12"
                Label1.Text = "December"
        End Select

        Label2.Text = CType(CurrentDate.Year, String)

        Dim i As Integer
        With Table2
            i = 1
            ' The grid has six rows of seven cells, which must already exist because cells are
            ' indexed, not added. For a 31-day month starting on Saturday, day 1 goes in row 0,
            ' column 6. Days 2 to 29 fill rows 1 to 4, and days 30 and 31 sit in row 5, columns 0
            ' and 1.
            For LoopOut = 0 To 5 'Rows
                If LoopOut = 0 Then
                    For LoopIn = StartDayOfWeek To 6 'Columns
                        If i = DaysInCurrentMonth Then
                            Exit For
                        End If
                        ' Each link's date is rebuilt from the displayed year and month with day
                        ' i, so it never depends on CurrentDate's own day.
                        Dim d As New Date(CurrentDate.Year, CurrentDate.Month, i)
                        dd = d
                        Dat = dd.ToShortDateString
                        Dim daytext As String
                        daytext = "<A HREF='#' class=""calcelllink"" OnClick=""close_calendar('" & Dat & "');"">" & i & "</A>"

                        .Rows(LoopOut).Cells(LoopIn).Text = daytext

                        i = i + 1
                    Next
                Else
                    For LoopIn = 0 To 6 'Columns
                        If i = DaysInCurrentMonth Then
                            Exit For
                        End If
                        Dim d As New Date(CurrentDate.Year, CurrentDate.Month, i)
                        dd = d
                        Dat = dd.ToShortDateString
                        Dim daytext As String
                        daytext = "<A HREF='#' class=""calcelllink"" OnClick=""close_calendar('" & Dat & "');"">" & i & "</A>"

                        .Rows(LoopOut).Cells(LoopIn).Text = daytext

                        i = i + 1
                    Next
                End If
            Next

        End With
        'next
        Dim nmonth As String
        nmonth = NextMonth.ToShortDateString
        ' Slashes become dots so the date travels in the query string, and CreateCalendar reverses
        ' this on the next load.
        nmonth = nmonth.Replace("/", ".")
        Dim i2 As Integer
        Dim j As String
        ' Everything from the first "?" is cut off so only the path is kept before new parameters
        ' are appended.
        i2 = Request.RawUrl.IndexOf("?")
        If i2 > 0 Then
            j = Request.RawUrl.Remove(i2, Request.RawUrl.ToString.Length - i2)
        Else
            j = Request.RawUrl
        End If
        ' The whole href is HTML-attribute encoded and formloc is URL-encoded, so the
        ' passed-through value stays inside the attribute and the query string.
        lblNextMonth.Text = "<a class='calbutton' href=""" & System.Web.HttpUtility.HtmlAttributeEncode(j & "?date=" & nmonth & "&formloc=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("formloc"))) & """>&gt;&gt;</a>"
        'previous
        Dim pmonth As String
        pmonth = PrevMonth.ToShortDateString
        pmonth = pmonth.Replace("/", ".")
        i2 = Request.RawUrl.IndexOf("?")
        If i2 > 0 Then
            j = Request.RawUrl.Remove(i2, Request.RawUrl.ToString.Length - i2)
        Else
            j = Request.RawUrl
        End If
        ' This mirrors the next-month link, using the previous month's date.
        lblPrevMonth.Text = "<a class='calbutton' href=""" & System.Web.HttpUtility.HtmlAttributeEncode(j & "?date=" & pmonth & "&formloc=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("formloc"))) & """>&lt;&lt;</a>"
    End Sub

End Class
End Namespace

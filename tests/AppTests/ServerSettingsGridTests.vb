Imports System.Data
Imports Xunit

Public Class ServerSettingsGridTests
    ''' <summary>
    ''' Columns.Add(name) makes every column a String. These are the names sGridItem.Render reads,
    ''' and there is deliberately no Priority column.
    ''' </summary>
    Private Shared Function ServerTable() As DataTable
        Dim t As New DataTable()
        For Each c In {"ServerName", "ServerID", "status", "DefaultSessionTimeout", "DefaultMaxSessionsTrackedPerSite", "LogReaderTimeSlice", "LogReaderThreads", "WorkerRowsBeforeSleep", "WorkerSleepTime", "DebugLevel"}
            t.Columns.Add(c)
        Next
        Return t
    End Function

    <Fact>
    Public Sub ServerRowRendersItsSettingsAsInputs()
        Dim t = ServerTable()
        ' The row's values follow the column order. ServerID "7" becomes the middle part of each
        ' input name, as in "txt:7:DefaultSessionTimeout".
        t.Rows.Add("web1", "7", "OK", "30", "5000", "250", "2", "100", "10", "1")
        Dim html = SSWeb.sGridItem.Render(t.Rows(0))
        Assert.Contains("name=""txt:7:DefaultSessionTimeout"" id=""txt:7:DefaultSessionTimeout"" type=text value=""30""", html)
        ' No Priority column: BelowNormal is selected.
        Assert.Contains("<option selected=""selected"" value=""BelowNormal"">", html)
    End Sub

    <Fact>
    Public Sub FailedServerRendersItsStatusOnly()
        Dim t = ServerTable()
        t.Rows.Add("web2", "8", "Unreachable", "x", "", "", "", "", "", "")
        ' With True and the "Unreachable" status, the cell shows only the bold status. The invalid
        ' "x" and the empty settings never reach an input.
        Dim html = SSWeb.sGridItem.Render(t.Rows(0), True)
        Assert.Contains("<b>Unreachable</b>", html)
        Assert.DoesNotContain("<input", html)
    End Sub
End Class

' Turns one data row holding a server's ID, name, status and settings into an HTML table row of
' editable inputs. The shared Render methods build an sGridItem, whose constructor copies the
' row's values into fields through Init. ToString then calls the protected Render to produce the
' markup. A row whose status is not "ok" in any case, or whose settings fail to convert, is drawn
' as a single red cell showing that status instead of inputs.
Namespace SSWeb
    Public Class sGridItem
        Public Status As String = "OK"
        Public ServerName As String = ""
        Public ServerID As Integer = 0
        Public DefaultSessionTimeout As Integer = 0
        Public DefaultMaxSessionsTrackedPerSite As Integer = 0
        Public LogReaderTimeSlice As Integer = 0
        Public LogReaderThreads As Integer = 0
        Public Priority As String = ""
        Public WorkerRowsBeforeSleep As Integer = 0
        Public WorkerSleepTime As Integer = 0
        Public DebugLevel As Integer = 0
        Public AltRow As Boolean = False

        ''' <summary>
        ''' Placeholders: {0} server ID, {1} setting name, {2} current value, {3} width used for
        ''' both size and Columns. For example, (7, "DebugLevel", 2, 5) gives an input named
        ''' "txt:7:DebugLevel" with value "2" and size "5", so a posted field maps back to its
        ''' server and setting.
        ''' </summary>
        Private TextString As String = "<td align=center><input name=""txt:{0}:{1}"" id=""txt:{0}:{1}"" type=text value=""{2}"" size=""{3}"" Columns=""{3}"" /></td>"
        Private altTextString As String = "<td align=center class=""datatablealt""><input name=""txt:{0}:{1}"" id=""txt:{0}:{1}"" type=text value=""{2}"" size=""{3}"" Columns=""{3}""  /></td>"

        Sub New(ByVal row As DataRow)
            Init(row, False)
        End Sub

        Sub New(ByVal row As DataRow, ByVal AltRow As Boolean)
            Init(row, AltRow)
        End Sub

        ''' <summary>
        ''' ServerName, ServerID and status are read outside the Try, so these three must convert or
        ''' the constructor throws; only the setting reads below are guarded.
        ''' </summary>
        Protected Sub Init(ByVal row As DataRow, ByVal AltRow As Boolean)
            Me.AltRow = AltRow
            ServerName = row.Item("ServerName")
            ServerID = row.Item("ServerID")
            Status = row.Item("status")
            ' Settings load only for an "ok" status; otherwise they keep their 0 or empty
            ' defaults, which Render never shows for such rows.
            If Status.ToLower = "ok" Then
                Try
                    DefaultSessionTimeout = row.Item("DefaultSessionTimeout")
                    DefaultMaxSessionsTrackedPerSite = row.Item("DefaultMaxSessionsTrackedPerSite")
                    LogReaderTimeSlice = row.Item("LogReaderTimeSlice")
                    LogReaderThreads = row.Item("LogReaderThreads")
                    ' When the table has no Priority column, "BelowNormal" is used so the
                    ' drop-down still preselects an option.
                    If row.Table.Columns.IndexOf("Priority") = -1 Then
                        Priority = "BelowNormal"
                    Else
                        Priority = row.Item("Priority")
                    End If
                    WorkerRowsBeforeSleep = row.Item("WorkerRowsBeforeSleep")
                    WorkerSleepTime = row.Item("WorkerSleepTime")
                    DebugLevel = row.Item("DebugLevel")
                Catch ex As Exception
                    Status = "ERROR"
                End Try
            End If
        End Sub

        Public Shared Function Render(ByVal row As DataRow) As String
            Return Render(row, False)
        End Function

        Public Shared Function Render(ByVal row As DataRow, ByVal AltRow As Boolean) As String
            Dim sg As New sGridItem(row, AltRow)
            Return sg.ToString
        End Function

        Private Function GenerateDDList()
            Return GenerateDDList(ServerID, Priority, AltRow)
        End Function

        ''' <summary>
        ''' The lowercased value is matched against idle, belownormal and normal; any other value
        ''' marks no option selected, so a browser shows the first, Idle.
        ''' </summary>
        Private Shared Function GenerateDDList(ByVal ServerID As Integer, ByVal selectedValue As String, ByVal AltRow As Boolean) As String
            selectedValue = selectedValue.ToLower
            Dim sb As New System.Text.StringBuilder
            sb.Append(vbCrLf & "<td align=center")
            sb.Append(String.Format("><select name=""lst:{0}:Priority"" id=""lst:{0}:Priority"">", ServerID) & vbCrLf)
            If selectedValue = "idle" Then
                sb.Append("<option selected=""selected"" value=""Idle"">Idle</option>" & vbCrLf)
            Else
                sb.Append("<option value=""Idle"">Idle</option>" & vbCrLf)
            End If
            If selectedValue = "belownormal" Then
                sb.Append("<option selected=""selected"" value=""BelowNormal"">Below Normal</option>" & vbCrLf)
            Else
                sb.Append("<option value=""BelowNormal"">Below Normal</option>" & vbCrLf)
            End If
            If selectedValue = "normal" Then
                sb.Append("<option selected=""selected"" value=""Normal"">Normal</option>" & vbCrLf)
            Else
                sb.Append("<option value=""Normal"">Normal</option>" & vbCrLf)
            End If

            sb.Append("</select></td>" & vbCrLf)

            Return sb.ToString
        End Function

        ''' <summary>
        ''' ToString delegates to Render, so the shared Render overloads and any string use of the
        ''' object yield the same row markup.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Render()
        End Function

        Protected Function Render() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append("<tr>")
            Dim rowOutput As String = TextString
            ' AltRow puts the datatablealt class on the name cell and every text input cell; the
            ' Priority drop-down cell gets no class either way.
            If AltRow Then
                sb.Append("<td class=""datatablealt""><span title=""" & ServerID & """>&nbsp;" & ServerName & "&nbsp;&nbsp;</span></td>")
                rowOutput = altTextString
            Else
                sb.Append("<td><span title=""" & ServerID & """>&nbsp;" & ServerName & "&nbsp;&nbsp;</span></td>")
            End If

            If Status.ToLower = "ok" Then
                ' Cells come out in a fixed order, with the Priority drop-down between
                ' LogReaderThreads and WorkerRowsBeforeSleep; the last argument is the box width
                ' in characters.
                sb.Append(String.Format(rowOutput, ServerID, "DefaultSessionTimeout", DefaultSessionTimeout, 4))
                sb.Append(String.Format(rowOutput, ServerID, "DefaultMaxSessionsTrackedPerSite", DefaultMaxSessionsTrackedPerSite, 6))
                sb.Append(String.Format(rowOutput, ServerID, "LogReaderTimeSlice", LogReaderTimeSlice, 4))
                sb.Append(String.Format(rowOutput, ServerID, "LogReaderThreads", LogReaderThreads, 3))
                sb.Append(GenerateDDList)
                sb.Append(String.Format(rowOutput, ServerID, "WorkerRowsBeforeSleep", WorkerRowsBeforeSleep, 3))
                sb.Append(String.Format(rowOutput, ServerID, "WorkerSleepTime", WorkerSleepTime, 3))
                sb.Append(String.Format(rowOutput, ServerID, "DebugLevel", DebugLevel, 5))
            Else
                ' A colspan of 99 lets the status message span the row's remaining columns.
                sb.Append("<td bgcolor=red colspan = 99 align=center><font color=white><b>" & Status & "</b></font></td>")
            End If
            sb.Append("</tr>")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Leaves every field at its default: status "OK", zero settings and an empty Priority,
        ''' which selects no drop-down option.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class
End Namespace

Namespace SSWeb.Utility
    Public Class Log


        ''' <summary>
        ''' One lock for all log files, so every write is serialized.
        ''' </summary>
        Private Shared TraceSyncer As Object = ""
        ''' <summary>
        ''' Line counts per file name are kept only in memory and restart from zero with the
        ''' AppDomain.
        ''' </summary>
        Private Shared lines As New Hashtable

        Public Shared Sub Trace(ByVal text As String, Optional ByVal logFileName As String = "SSLog.log", Optional ByVal DebugLevel As Integer = 1, Optional ByVal category As String = "", Optional ByVal IndentLevel As Integer = -1)
            ' Log files live in the Config folder.
            Dim tmpFilePath As String = IO.Path.Combine(WebSiteConstants.PhysicalConfigPath, logFileName)
            Try
                Dim lineNumber As Object
                Dim sw As IO.StreamWriter


                SyncLock TraceSyncer
                    lineNumber = lines.Item(logFileName)


                    'increment the line numbers for each file name
                    If lineNumber Is Nothing Then
                        lineNumber = -1
                    End If

                    ' The first call for a file yields 0, so the size check runs on the first
                    ' write and on every 1000th after it.
                    lineNumber = CInt(lineNumber) + 1
                    lines.Item(logFileName) = lineNumber

                    If lineNumber Mod 1000 = 0 Then
                        'Only check size every 1000 lines.
                        Try
                            If System.IO.File.Exists(tmpFilePath) Then
                                Dim FI As New System.IO.FileInfo(tmpFilePath)
                                ' Over 10,000,000 bytes, the log is copied to .bak, overwriting
                                ' any earlier backup, then deleted. The next write starts a new
                                ' file, so at most one backup exists.
                                If FI.Length > 10000000 Then
                                    ' Filesize exceeded 10MB -- Backup the existing log and create a new one
                                    Try
                                        FI.CopyTo(tmpFilePath + ".bak", True)
                                    Catch ex As Exception
                                        ' Most probably the backup file is in use
                                        ' No need to be alarmed since the original file will be removed by the Delete call below
                                        ' and the backup may be recreated later
                                    End Try
                                    FI.Delete()
                                End If
                            End If
                        Catch
                            'If error when checking size, just continue.
                        End Try
                    End If


                    ' The file is opened in append mode for each line and created if missing. Any
                    ' failure is swallowed so logging never throws to the caller.
                    sw = New IO.StreamWriter(tmpFilePath, True)
                    sw.WriteLine(DateTime.Now.ToString("G") & "] " & text)
                    sw.Close()
                    sw = Nothing
                End SyncLock
            Catch
            End Try
        End Sub
        Public Shared Sub Trace(ByVal ex As Exception)
            Trace("*** " & ex.ToString, "SSExceptions.Log", 99, "Exception", 0)
        End Sub
    End Class
End Namespace

Imports Microsoft.VisualBasic
Imports System.Web

Namespace SSWeb.Utility
    ''' <summary>
    ''' Useful website constants
    ''' </summary>
    Public Class WebSiteConstants
        ''' <summary>
        ''' All members are Shared, so an instance carries no state.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The machine name, "NOMACHINENAMEAVAILABLE" if an exception occurs
        ''' </summary>
        Public Shared ReadOnly Property MachineName() As String
            Get
                ' Any exception is turned into NOMACHINENAME, so callers always get a string.
                Try
                    Return Environment.MachineName
                Catch ex As Exception
                    Return NOMACHINENAME
                End Try
            End Get
        End Property

        Public Const NOMACHINENAME = "NOMACHINENAMEAVAILABLE"

        ''' <summary>
        ''' "" means not yet computed. The value is cached for the life of the AppDomain.
        ''' </summary>
        Private Shared _PhysicalRootPath As String = ""
        ''' <summary>
        ''' This includes a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalRootPath() As String
            Get
                If _PhysicalRootPath = "" Then
                    ' The first read needs HttpContext.Current, so it must happen during a
                    ' request. Later reads use the cache. For example, "C:\wwwroot" becomes
                    ' "C:\wwwroot\".
                    _PhysicalRootPath = HttpContext.Current.Server.MapPath("/").Replace("/"c, IO.Path.DirectorySeparatorChar)
                    If Not _PhysicalRootPath.EndsWith(IO.Path.DirectorySeparatorChar) Then _PhysicalRootPath = _PhysicalRootPath + IO.Path.DirectorySeparatorChar
                End If
                Return _PhysicalRootPath
            End Get
        End Property
        ''' <summary>
        ''' This does NOT include a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalRootPathNS() As String
            Get
                Dim tmpString As String = PhysicalRootPath
                ' Removes the last character, e.g. "C:\Site\" gives "C:\Site". A lone "\" gives
                ' "".
                If tmpString = IO.Path.DirectorySeparatorChar Then
                    Return ""
                Else
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property

        Private Shared _PhysicalAppPath As String = ""
        ''' <summary>
        ''' The path to the running application.  Includes trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalAppPath() As String
            Get
                If _PhysicalAppPath = "" Then
                    ' BaseDirectory needs no HttpContext, so this works from background threads.
                    _PhysicalAppPath = AppDomain.CurrentDomain.BaseDirectory.Replace("/"c, IO.Path.DirectorySeparatorChar)
                    If Not _PhysicalAppPath.EndsWith(IO.Path.DirectorySeparatorChar) Then _PhysicalAppPath = _PhysicalAppPath + IO.Path.DirectorySeparatorChar
                End If
                Return _PhysicalAppPath
            End Get
        End Property
        ''' <summary>
        ''' This does NOT include a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalAppPathNS() As String
            Get
                Dim tmpString As String = PhysicalAppPath
                If tmpString = IO.Path.DirectorySeparatorChar Then
                    Return ""
                Else
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property


        Private Shared _VirtualAppPath As String = ""
        ''' <summary>
        ''' This includes leading and trailing /.
        ''' </summary>
        Public Shared ReadOnly Property VirtualAppPath()
            Get
                If _VirtualAppPath = "" Then
                    'We used to just use HttpContext.Current.Request.ApplicationPath, but in the case of virtual directories, that returns the name of the root not of the application.
                    '   So, we're going to figure it out relative to PhysicalAppPath and PhysicalRootPath.  If PhysicalAppPath doesn't start with PhysicalRootPath, then
                    '   we'll give up and try to guess.
                    If PhysicalAppPath.StartsWith(PhysicalRootPath) Then
                        If PhysicalAppPath.Length = PhysicalRootPath.Length Then
                            _VirtualAppPath = "/"
                        Else
                            _VirtualAppPath = PhysicalAppPath.Substring(PhysicalRootPath.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
                            If Not _VirtualAppPath.StartsWith("/") Then _VirtualAppPath = "/" + _VirtualAppPath
                            If Not _VirtualAppPath.EndsWith("/") Then _VirtualAppPath = _VirtualAppPath + "/"
                        End If
                    Else
                        '*** Fall back to old way.
                        _VirtualAppPath = HttpContext.Current.Request.ApplicationPath
                        If Not _VirtualAppPath.StartsWith("/") Then _VirtualAppPath = "/" + _VirtualAppPath
                        If Not _VirtualAppPath.EndsWith("/") Then _VirtualAppPath = _VirtualAppPath + "/"
                    End If
                End If
                Return _VirtualAppPath
            End Get
        End Property
        ''' <summary>
        ''' This does NOT include leading and trailing /.  BUT, if the VirtualAppPath were "/", it leaves it.
        ''' </summary>
        Public Shared ReadOnly Property VirtualAppPathNS() As String
            Get
                Dim tmpString As String = VirtualAppPath
                ' Only the trailing / is removed: "/stats/" gives "/stats", and "/" gives "".
                If tmpString = "/" Then
                    Return ""
                Else
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Timeout value to be used in all SQL Connections, in seconds.
        ''' </summary>
        Public Shared ReadOnly Property QueryTimeout() As Integer
            Get
                ' A fixed 10 seconds.
                Return 10
            End Get
        End Property

        Private Shared _PhysicalConfigPath As String = ""
        ''' <summary>
        ''' The path to the Config directory. This includes a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalConfigPath() As String
            Get
                If _PhysicalConfigPath = "" Then
                    ' Built from PhysicalAppPath, so "C:\App\" gives "C:\App\Config\".
                    _PhysicalConfigPath = PhysicalAppPath + "Config" + IO.Path.DirectorySeparatorChar
                End If
                Return _PhysicalConfigPath
            End Get
        End Property
        ''' <summary>
        ''' The path to the Config directory. This does NOT include a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalConfigPathNS() As String
            Get
                Dim tmpString As String = PhysicalConfigPath
                If tmpString = IO.Path.DirectorySeparatorChar Then
                    Return ""
                Else
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property


        Private Shared _PhysicalUpdatesPath As String = ""
        ''' <summary>
        ''' The path to the Updates directory. This includes a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalUpdatesPath() As String
            Get
                If _PhysicalUpdatesPath = "" Then
                    _PhysicalUpdatesPath = PhysicalAppPath + "Updates" + IO.Path.DirectorySeparatorChar
                End If
                Return _PhysicalUpdatesPath
            End Get
        End Property
        ''' <summary>
        ''' The path to the Updates directory. This does NOT include a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalUpdatesPathNS() As String
            Get
                Dim tmpString As String = PhysicalUpdatesPath
                If tmpString = IO.Path.DirectorySeparatorChar Then
                    Return ""
                Else
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property

        Private Shared _PhysicalChartImagesPath As String = ""
        ''' <summary>
        ''' The path to the ChartImages directory. This includes a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalChartImagesPath() As String
            Get
                If _PhysicalChartImagesPath = "" Then
                    _PhysicalChartImagesPath = PhysicalAppPath + "ChartImages" + IO.Path.DirectorySeparatorChar
                End If
                Return _PhysicalChartImagesPath
            End Get
        End Property
        ''' <summary>
        ''' This does NOT include a trailing path separator
        ''' </summary>
        Public Shared ReadOnly Property PhysicalChartImagesPathNS() As String
            Get
                Dim tmpString As String = PhysicalChartImagesPath
                If tmpString = IO.Path.DirectorySeparatorChar Then
                    Return ""
                Else
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property

        Private Shared _VirtualChartImagesPath As String = ""
        ''' <summary>
        ''' The path to the ChartImages directory. This includes leading and trailing /.
        ''' </summary>
        Public Shared ReadOnly Property VirtualChartImagesPath() As String
            Get
                If _VirtualChartImagesPath = "" Then
                    ' VirtualAppPath has both slashes, so "/stats/" gives "/stats/ChartImages/".
                    _VirtualChartImagesPath = VirtualAppPath & "ChartImages/"
                End If
                Return _VirtualChartImagesPath
            End Get
        End Property
        ''' <summary>
        ''' This does NOT include leading and trailing /.  
        ''' </summary>
        Public Shared ReadOnly Property VirtualChartImagesPathNS() As String
            Get
                Dim tmpString As String = VirtualChartImagesPath
                If tmpString = "\" Then
                    Return ""
                Else
                    ' Removes the trailing /: "/stats/ChartImages/" gives "/stats/ChartImages".
                    Return tmpString.Substring(0, tmpString.Length - 1)
                End If
            End Get
        End Property

        Public Shared SavedMessage As String = "Your settings have been saved."
    End Class
End Namespace

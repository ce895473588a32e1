Imports System.Text.RegularExpressions

Namespace SSWeb
''' <summary>
''' Patterns shared by the settings pages.
''' </summary>
Public Class GeneralRegularExpressions

    ''' <summary>A dotted IPv4 address, each part 0 to 255.</summary>
    Public Shared ReadOnly rxIPAddress As New Regex("^((25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)\.){3}(25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)$", RegexOptions.Compiled)

End Class
End Namespace

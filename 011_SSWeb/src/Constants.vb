' Holds shared chart formatting defaults: font family and size, label angle, label interval and a
' label flag.
Namespace SSWeb

    Module Constants

        Public Const strChartFontFamily As String = "Arial"
        Public Const intChartFontSize As Integer = 8
        Public Const intChartFontAngle As Integer = 30
        Public Const intChartLabelInterval As Integer = 1
        Public Const booChartLabelSet As Boolean = False

    End Module

End Namespace

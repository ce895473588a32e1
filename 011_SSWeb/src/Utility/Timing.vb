' Measures the time between StartTiming and StopTiming using Stopwatch timestamps, minus a fixed
' measuring overhead. The shared constructor works out that overhead once, as the average gap
' between 100 back-to-back pairs of timestamps. Each property divides the corrected tick
' difference by Frequency, which is ticks per second, and then scales it to the unit wanted. Call
' StartTiming and then StopTiming before reading a property.
Namespace SSWeb.Utility
    Public Class Timing
        Protected Counter1 As Long
        Protected Counter2 As Long
        Protected Shared Frequency As Long = 0
        Protected Shared OverheadTicks As Long = 0
        ''' <summary>
        ''' These wrappers always return True, so the check in the shared constructor always passes.
        ''' </summary>
        Protected Shared Function QueryPerformanceCounter(ByRef nPfCt As Long) As Boolean
            nPfCt = Stopwatch.GetTimestamp() : Return True
        End Function
        Protected Shared Function QueryPerformanceFrequency(ByRef nPfFreq As Long) As Boolean
            nPfFreq = Stopwatch.Frequency : Return True
        End Function

        Shared Sub New()
            If QueryPerformanceFrequency(Frequency) Then
                Dim Ticks1, Ticks2 As Long, Count As Integer
                Dim TotalTicks As Long
                For Count = 1 To 100
                    QueryPerformanceCounter(Ticks1)
                    QueryPerformanceCounter(Ticks2)
                    TotalTicks += (Ticks2 - Ticks1)
                Next
                ' For example, a total of 300 ticks over 100 pairs gives an overhead of 3 ticks,
                ' which every property subtracts.
                OverheadTicks = CLng(TotalTicks / 100)
            End If

        End Sub

        Public Sub StartTiming()
            QueryPerformanceCounter(Counter1)
        End Sub

        Public Sub StopTiming()
            QueryPerformanceCounter(Counter2)
        End Sub

        Public ReadOnly Property TotalHours() As Double
            Get
                Return _
                    CDbl(Counter2 - Counter1 - OverheadTicks) / _
                    CDbl(Frequency) / 3600
            End Get
        End Property

        Public ReadOnly Property TotalMinutes() As Double
            Get
                Return _
                    CDbl(Counter2 - Counter1 - OverheadTicks) / _
                    CDbl(Frequency) / 60
            End Get
        End Property

        Public ReadOnly Property TotalSeconds() As Double
            Get
                Return _
                    CDbl(Counter2 - Counter1 - OverheadTicks) / _
                    CDbl(Frequency)
            End Get
        End Property

        Public ReadOnly Property TotalMilliseconds() As Double
            Get
                ' Multiplying before dividing keeps the fraction. For example, with a Frequency of
                ' 10,000,000 and 25,003 ticks minus 3 ticks of overhead, the result is 2.5 ms.
                Return _
                    CDbl((Counter2 - Counter1 - OverheadTicks) * 1000.0) / _
                    CDbl(Frequency)
            End Get
        End Property

        Public ReadOnly Property TotalNanoseconds() As Double
            Get
                Return _
                    CDbl((Counter2 - Counter1 - OverheadTicks) * 1000000000.0) / _
                    CDbl(Frequency)
            End Get
        End Property

    End Class
End Namespace

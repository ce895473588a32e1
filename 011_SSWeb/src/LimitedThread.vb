' Limits how many wrapped threads run at once to MaxThreads, and can abort those that run past a
' time limit. Start waits for a free slot in the shared RunningThreads counter, starts a shared
' controller thread if none exists, then starts the inner thread and, when a limit was given,
' registers it for timing. The controller wakes every 15 ms, aborts any overdue threads, and exits
' once no wrapped threads are running. DoWork gives back the slot when the delegate ends or is
' aborted, and runs the abort callback on abort.
Imports System
Imports System.Threading
Imports System.Collections.Generic

Namespace SSWeb
Public Class LimitedThread
    Public Shared MaxThreads As Integer = 100
    Private Shared RunningThreads As Integer = 0
    Public InnerThread As Thread
    Private internalStart As ThreadStart
    ''' <summary>
    ''' The default of -1 means no time limit. Only values above zero register the thread for
    ''' timing.
    ''' </summary>
    Private internalAbortTime As Integer = -1
    Private threadStartTime As DateTime
    Private onaborted As ThreadStart = Nothing
    Private Shared TimedThreadList As New ArrayList(100)
    Private Shared ControllerThread As Thread = Nothing
    Private Shared ReadOnly ControllerLock As New Object()

    Public Sub New(ByVal start As ThreadStart)
        internalStart = start
        InnerThread = New Thread(AddressOf Me.DoWork)
        InnerThread.Name = "LimitedThread"
    End Sub

    Public Sub New(ByVal start As ThreadStart, ByVal MSBeforeAbort As Integer, ByVal aborted As ThreadStart)
        internalStart = start
        onaborted = aborted
        internalAbortTime = MSBeforeAbort
        InnerThread = New Thread(AddressOf Me.DoWork)
        InnerThread.Name = "LimitedThread"
    End Sub

    Private Sub New()
        'NO PUBLIC CONSTRUCTOR - HIDDEN
    End Sub

    Private Shared Sub ControlLoop()
        Do
            Thread.Sleep(15)
            CleanThreads()
            SyncLock ControllerLock
                If RunningThreads <= 0 Then
                    ' The reference is cleared under the same lock that Start uses, so the next
                    ' Start creates a fresh controller.
                    ControllerThread = Nothing
                    Return
                End If
            End SyncLock
        Loop
    End Sub
    Private Shared Sub CleanThreads()
        Dim removalList As New ArrayList()
        Dim t As LimitedThread
        Dim d As DateTime = DateTime.Now
        Dim ts As TimeSpan

        SyncLock TimedThreadList.SyncRoot
            For Each t In TimedThreadList
                ts = d.Subtract(t.threadStartTime)
                ' For example, with a limit of 5000 ms and a start at 12:00:00.000, the thread is
                ' aborted at the first check after 12:00:05.000.
                If ts.TotalMilliseconds > t.internalAbortTime Then
                    t.InnerThread.Abort()
                    removalList.Add(t)
                End If
                Thread.Sleep(1)
            Next
            For Each t In removalList
                TimedThreadList.Remove(t)
            Next
        End SyncLock
    End Sub

    Public Sub Start()
        ' The counter is incremented before it is checked. With MaxThreads at 100 and 100 threads
        ' already running, the result is 101, so the increment is undone and the check is retried
        ' every 1 ms.
        Do While Interlocked.Increment(RunningThreads) > MaxThreads
            Interlocked.Decrement(RunningThreads)
            Thread.Sleep(1)
        Loop
        SyncLock ControllerLock
            If ControllerThread Is Nothing Then
                ControllerThread = New Thread(AddressOf ControlLoop)
                ControllerThread.Name = "LimitedThread Controller"
                ControllerThread.Start()
            End If
        End SyncLock
        InnerThread.Start()
        If internalAbortTime > 0 Then
            ' The start time is recorded after InnerThread.Start, so the time limit is counted
            ' from this point.
            threadStartTime = DateTime.Now
            SyncLock TimedThreadList.SyncRoot
                TimedThreadList.Add(Me)
            End SyncLock
        End If

    End Sub
    Private Sub DoWork()
        Try
            internalStart.Invoke()
        Catch ex As ThreadAbortException
            If onaborted IsNot Nothing Then onaborted.Invoke()
        Finally
            Interlocked.Decrement(RunningThreads)
        End Try
    End Sub
End Class
End Namespace

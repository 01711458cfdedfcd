Namespace RenleTro.Threading
''' <summary>
''' Runs ThreadMain on its own background thread. ThreadMain watches ShutdownRequested and returns
''' when it is set.
''' </summary>
Public MustInherit Class ThreadManager
    Private mThread As System.Threading.Thread
    Private ReadOnly mStarted As New System.Threading.ManualResetEvent(False)
    Protected ReadOnly ShutdownRequested As New System.Threading.ManualResetEvent(False)

    Public MustOverride ReadOnly Property Name As String
    Protected MustOverride Sub ThreadMain()

    Public Sub Start()
        mThread = New System.Threading.Thread(AddressOf Run) With {.Name = Name, .IsBackground = True}
        mThread.Start()
        mStarted.Set()
    End Sub

    Private Sub Run()
        Try
            ThreadMain()
        Catch ex As Exception
            Logger.Logger.Log(Logger.LogLevel.Error, "{0}: {1}", Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Waits until Start has finished starting the thread.
    ''' </summary>
    Protected Sub WaitForSignal()
        mStarted.WaitOne()
    End Sub

    Protected Sub ThreadExit()
        Logger.Logger.Log(Logger.LogLevel.Info, "{0} Exited.", Name)
    End Sub

    ''' <summary>
    ''' Asks every manager given to stop, then waits up to TimeoutMs for each thread to end.
    ''' </summary>
    Public Shared Sub ShutdownThreads(ByVal TimeoutMs As Integer, ByVal ParamArray Managers() As ThreadManager)
        Dim running = Managers.Where(Function(m) m IsNot Nothing).ToList()
        For Each m As ThreadManager In running
            m.ShutdownRequested.Set()
        Next
        For Each m As ThreadManager In running
            If m.mThread IsNot Nothing Then m.mThread.Join(TimeoutMs)
        Next
    End Sub
End Class
End Namespace

' Stand-in for the maker's NorthernApex.Threading library, which cannot be had.
Imports System.Threading

Namespace Threading

    ''' <summary>
    ''' Runs ThreadMain on a thread of its own until Shutdown sets ShutdownEvent.
    ''' </summary>
    Public MustInherit Class ThreadManager
        Private mThread As Thread
        Private ReadOnly mShutdownEvent As New ManualResetEvent(False)

        Public Overridable ReadOnly Property Name As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        Public ReadOnly Property ShutdownEvent As WaitHandle
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Public Sub Start()
            mShutdownEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.Name = Name, .IsBackground = True}
            mThread.Start()
        End Sub

        Public Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        ''' <summary>
        ''' Signals the thread and waits up to Timeout_ms (-1 waits without limit) for it to end.
        ''' </summary>
        Public Function ShutdownWithWait(Timeout_ms As Integer) As Boolean
            Shutdown()
            Return mThread Is Nothing OrElse mThread.Join(Timeout_ms)
        End Function

        Public Sub Abort()
            If IsRunning Then mThread.Abort()
        End Sub

        ''' <summary>
        ''' Signals every manager that is not Nothing, then waits for all of them within Timeout_ms.
        ''' </summary>
        Protected Sub ShutdownThreads(Timeout_ms As Integer, ParamArray Managers() As ThreadManager)
            Dim Watch = Diagnostics.Stopwatch.StartNew()
            For Each Mgr In Managers
                If Mgr IsNot Nothing Then Mgr.Shutdown()
            Next
            For Each Mgr In Managers
                If Mgr IsNot Nothing AndAlso Mgr.mThread IsNot Nothing Then
                    Mgr.mThread.Join(Math.Max(0, Timeout_ms - CInt(Watch.ElapsedMilliseconds)))
                End If
            Next
        End Sub
    End Class

End Namespace

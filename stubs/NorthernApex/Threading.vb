' Stand-in for the maker's library NorthernApex (threading): ThreadManager, the base of the
' program's worker classes. Start runs ThreadMain on a real background thread; Stop sets
' AbortRequestEvent, which ThreadMain watches, and waits for the thread to end.
Imports System.Threading

Namespace Global.NorthernApex.Threading
    Public MustInherit Class ThreadManager
        Private mThread As Thread
        Private mIsStarted As Boolean
        Private ReadOnly mAbortRequestEvent As New ManualResetEvent(False)

        Public Overridable ReadOnly Property Name As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        ''' <summary>
        ''' True from Start until ThreadMain returns.
        ''' </summary>
        Public ReadOnly Property IsStarted As Boolean
            Get
                Return mIsStarted
            End Get
        End Property

        Protected ReadOnly Property AbortRequestEvent As ManualResetEvent
            Get
                Return mAbortRequestEvent
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        Public Sub Start()
            mAbortRequestEvent.Reset()
            mIsStarted = True
            mThread = New Thread(AddressOf Run)
            mThread.Name = Me.Name
            mThread.IsBackground = True
            mThread.Start()
        End Sub

        Private Sub Run()
            Try
                ThreadMain()
            Finally
                mIsStarted = False
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the thread has ended (or never ran) within Timeout_ms.
        ''' </summary>
        Public Function [Stop](Timeout_ms As Integer) As Boolean
            mAbortRequestEvent.Set()
            Return (mThread Is Nothing) OrElse mThread.Join(Timeout_ms)
        End Function

        ''' <summary>
        ''' Stops each thread in turn; entries that are Nothing are skipped.
        ''' </summary>
        Protected Shared Sub ShutdownThreads(Timeout_ms As Integer, ParamArray Threads As ThreadManager())
            For Each Thrd As ThreadManager In Threads
                If (Thrd IsNot Nothing) Then
                    Thrd.Stop(Timeout_ms)
                End If
            Next
        End Sub
    End Class
End Namespace

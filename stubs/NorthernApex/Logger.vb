' Stand-in for the maker's library NorthernApex (logging): Logger sends each entry to its
' listeners; a LogFileListener appends the entries at or above its level to the log file
' VisibilityPortal.log in the data folder.
Imports System.IO

Namespace Global.NorthernApex
    Public NotInheritable Class Logger
        Public Enum LogLevel
            Debug
            Info
            Warning
            [Error]
            ERR = [Error]
            ERR_LOG_LVL = [Error]
            STARTUP_LOG_LVL = Info
            SHUTDOWN_LOG_LVL = Info
        End Enum

        Private Shared ReadOnly mListeners As New List(Of LogFileListener)

        ''' <summary>
        ''' Starts over with no listeners.
        ''' </summary>
        Public Shared Sub Initialize()
            SyncLock mListeners
                mListeners.Clear()
            End SyncLock
        End Sub

        Public Shared Sub AddListener(Listener As LogFileListener)
            SyncLock mListeners
                mListeners.Add(Listener)
            End SyncLock
        End Sub

        Public Shared Sub Log(Level As LogLevel, Format As String, ParamArray Args As Object())
            ' By number: the names that share a value would not print the same each time.
            Dim Line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", Date.Now, New String() {"Debug", "Info", "Warning", "Error"}(Level), String.Format(Format, Args))
            ' One lock for all listeners, so entries from different threads never interleave.
            SyncLock mListeners
                For Each Listener As LogFileListener In mListeners
                    If (Level >= Listener.Level) Then
                        Listener.Write(Line)
                    End If
                Next
            End SyncLock
        End Sub

        Public Shared Sub Entry(Level As LogLevel, Format As String, ParamArray Args As Object())
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub LogWarning(Format As String, ParamArray Args As Object())
            Log(LogLevel.Warning, Format, Args)
        End Sub

        Public Shared Sub LogError(Format As String, ParamArray Args As Object())
            Log(LogLevel.Error, Format, Args)
        End Sub

        ''' <summary>
        ''' Logs where the program is: the calling thread's stack.
        ''' </summary>
        Public Shared Sub SysDump()
            Log(LogLevel.Error, "SysDump: {0}", Environment.StackTrace)
        End Sub

        Public Shared Sub ExceptionDump(Obj As Object)
            Log(LogLevel.Error, "ExceptionDump: {0}", Obj)
        End Sub
    End Class

    Public Class LogFileListener
        Public ReadOnly Property Level As Logger.LogLevel

        Public Sub New(Level As Logger.LogLevel)
            Me.Level = Level
        End Sub

        Public Sub Write(Line As String)
            File.AppendAllText(Path.Combine(App2.BitStringUtil.GetDataFolderPath(), "VisibilityPortal.log"), Line & Environment.NewLine)
        End Sub
    End Class
End Namespace

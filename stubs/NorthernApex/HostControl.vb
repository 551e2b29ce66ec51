' Stand-in for the maker's library NorthernApex (the Core's client): HostControl and the classes around it.
' The Core, the central host, is a server that is not to be had, so this plain in-process stand-in plays it:
' it takes the log-on with the account it was given, assigns station numbers and keeps the tag observations
' it receives as lines in a record file in the data folder (CoreRecord.txt).
Imports System.IO
Imports NorthernApex.Threading

Namespace Global.NorthernApex.CabineTRACK.Omega

    Public Enum AuthenticationStatus
        WantToBeOnLine = 0
        OnLine = 1
        ' The Core refused the account
        Refused = 2
    End Enum

    Public Class AuthenticationReply
        Public Sub New(AuthenticationFailed As Boolean, AssignedStationNumber As Integer)
            Me.AuthenticationFailed = AuthenticationFailed
            Me.AssignedStationNumber = AssignedStationNumber
        End Sub

        Public ReadOnly Property AuthenticationFailed As Boolean
        Public ReadOnly Property AssignedStationNumber As Integer
    End Class

    Public Class Station
        Public Sub New(StationNum As Integer, Name As String)
            Me.StationNum = StationNum
            Me.Name = Name
        End Sub

        Public ReadOnly Property StationNum As Integer
        Public ReadOnly Property Name As String

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return StationNum = 0
            End Get
        End Property

        Public Sub EnableXFerToBackup()
            Logger.Log(Logger.LogLevel.Info, "<Core> Station {0}: transfer to backup enabled", StationNum)
        End Sub
    End Class

    Public Class HostControl
        Inherits ThreadManager

        Public Event ConnectionStatusChanged(sender As Object, IsConnected As Boolean)
        Public Event AuthenticationChanged(sender As Object, Reply As AuthenticationReply)
        Public Event StationLogOnChanged(sender As Object, Station As Station)

        ''' <summary>
        ''' The Core's stations, one per account, numbered from 1 in the order they first logged on.
        ''' </summary>
        Private Shared ReadOnly mStations As New Dictionary(Of String, Station)

        Friend mUserName As String
        Friend mPassword As String
        Private ReadOnly mReaderType As String
        Private mStatus As AuthenticationStatus = AuthenticationStatus.WantToBeOnLine
        Private mMsgXferLogging As Boolean
        Private mPortalReport As String

        Public Sub New(UserName As String, Password As String, ReaderType As String)
            mUserName = UserName
            mPassword = Password
            mReaderType = ReaderType
        End Sub

        Public ReadOnly Property AuthenticationStatus As AuthenticationStatus
            Get
                Return mStatus
            End Get
        End Property

        Public Sub EnableMsgXferLogging(Enabled As Boolean)
            mMsgXferLogging = Enabled
        End Sub

        ''' <summary>
        ''' Keeps what the portal last reported and logs each change.
        ''' </summary>
        Public Sub StartHost(Enabled As Boolean, Running As Boolean, ReaderConnected As Boolean)
            Dim Report As String = String.Format("enabled {0}, running {1}, reader connected {2}", Enabled, Running, ReaderConnected)
            If (Report <> mPortalReport) Then
                mPortalReport = Report
                Logger.Log(Logger.LogLevel.Info, "<Core> Portal reports {0}", Report)
            End If
        End Sub

        Public Function GetStationInfo(StationNumber As Integer, ByRef Station As Station) As Boolean
            SyncLock mStations
                Station = mStations.Values.FirstOrDefault(Function(S) S.StationNum = StationNumber)
            End SyncLock
            Return Station IsNot Nothing
        End Function

        ''' <summary>
        ''' The Core takes the observation only while a station is logged on, and records it as one line:
        ''' station number, EPC, antenna, time.
        ''' </summary>
        Public Function SendTagXferReq(TagObs As TagObservation) As Boolean
            If (mStatus <> AuthenticationStatus.OnLine) Then
                Logger.LogWarning("<Core> Tag {0} refused: no station logged on", TagObs.Tag.EPC)
                Return False
            End If

            Dim Line As String = String.Format("{0},{1},{2},{3:yyyy-MM-dd HH:mm:ss.fff}", TagObs.StationNumber, TagObs.Tag.EPC, TagObs.Antenna, TagObs.Timestamp)
            File.AppendAllText(Path.Combine(App2.BitStringUtil.GetDataFolderPath(), "CoreRecord.txt"), Line & Environment.NewLine)
            If (mMsgXferLogging) Then
                Logger.Log(Logger.LogLevel.Info, "<Core> Tag transfer: {0}", Line)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Connected while the thread runs: the log-on is answered at once, then the thread waits for Stop.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            RaiseEvent ConnectionStatusChanged(Me, True)

            If (String.IsNullOrEmpty(mUserName) OrElse String.IsNullOrEmpty(mPassword)) Then
                mStatus = AuthenticationStatus.Refused
                If (mMsgXferLogging) Then
                    Logger.Log(Logger.LogLevel.Info, "<Core> Log-on of '{0}' refused", mUserName)
                End If
                RaiseEvent AuthenticationChanged(Me, New AuthenticationReply(True, 0))
            Else
                Dim Stn As Station = Nothing
                SyncLock mStations
                    If (Not mStations.TryGetValue(mUserName, Stn)) Then
                        Stn = New Station(mStations.Count + 1, mUserName)
                        mStations.Add(mUserName, Stn)
                    End If
                End SyncLock
                mStatus = AuthenticationStatus.OnLine
                If (mMsgXferLogging) Then
                    Logger.Log(Logger.LogLevel.Info, "<Core> Log-on of '{0}' ({1}): station {2}", mUserName, mReaderType, Stn.StationNum)
                End If
                RaiseEvent AuthenticationChanged(Me, New AuthenticationReply(False, Stn.StationNum))
                RaiseEvent StationLogOnChanged(Me, Stn)
            End If

            AbortRequestEvent.WaitOne()
            mStatus = AuthenticationStatus.WantToBeOnLine
            RaiseEvent ConnectionStatusChanged(Me, False)
        End Sub
    End Class

    Public Module ModuleHostControl
        ''' <summary>
        ''' Restarts the connection to the Core with the given account.
        ''' </summary>
        Public Sub StartUp(Host As HostControl, UserName As String, Password As String)
            Host.Stop(1000)
            Host.mUserName = UserName
            Host.mPassword = Password
            Host.Start()
        End Sub
    End Module

End Namespace

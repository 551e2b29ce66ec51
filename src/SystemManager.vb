' Runs one background thread that turns reader and host callbacks into queued SysEvent items and
' handles them one at a time as a state machine. Callbacks from the reader and host control
' threads, the startup timer and the public setters only enqueue. The system thread dequeues each
' event, dispatches it by the current RunState and event code, and lets handlers request a new
' state through SetState. ProcessEvent applies that request after the handler returns, running
' LeaveState, then EnterState, then raising StateChanged. The host control is created only once
' the reader reports started. Each tag the host accepts adds one to a production count kept in a
' four-byte file, guarded by a lock on the shared ProdCountData buffer.
Imports NorthernApex
Imports NorthernApex.RFID.Impinj
Imports NorthernApex.CabineTRACK
Imports NorthernApex.CabineTRACK.Omega
Imports NorthernApex.RFID.EPCglobal.TDS
Imports System.Threading
Imports NorthernApex.Threading
Imports Westwind.Utilities
Imports App2

Public Class SystemManager
  Inherits ThreadManager


  ''' <summary>
  ''' Raised from ChangeState on the system thread, after EnterState has run for the new state.
  ''' </summary>
  Public Delegate Sub StateChangedDelegate(ByVal SysMgr As SystemManager, ByVal OldState As RunState, ByVal NewState As RunState)
  Public Event StateChanged As StateChangedDelegate

  ''' <summary>
  ''' Raised once for each dispatched event, with the state as it was before any change the handler
  ''' requested; EventFailed is raised instead when the handler recorded a message through SetError.
  ''' </summary>
  Public Delegate Sub EventProcessedDelegate(ByVal SysMgr As SystemManager, ByVal CurState As RunState, ByVal Ev As SysEvent)
  Public Event EventProcessed As EventProcessedDelegate
  Public Delegate Sub EventFailedDelegate(ByVal SysMgr As SystemManager, ByVal CurState As RunState, ByVal Ev As SysEvent, ByVal ErrMsg As String)
  Public Event EventFailed As EventFailedDelegate

  Public Delegate Sub TagObservedDelegate(ByVal SysMgr As SystemManager, ByVal TagObs As TagObservation)
  Public Event TagObserved As TagObservedDelegate

  Public Delegate Sub TagWriteDelegate(ByVal SysMgr As SystemManager, ByVal TagData As OMEGA128)
  Public Event TagWrite As TagWriteDelegate

  Public Delegate Sub PlacardTagReadDelegate(ByVal SysMgr As SystemManager, ByVal Status As Integer, ByVal TagList As List(Of EPCEncoding))
  Public Event PlacardTagRead As PlacardTagReadDelegate

#Region "Inner Classes and Enumerations"
  Protected Class NetworkInfo
    Public IPAdrs As String
    Public CIDR As Byte
    Public Sub New(ByVal IPAdrs As String, ByVal CIDR As Byte)
      Me.IPAdrs = IPAdrs
      Me.CIDR = CIDR
    End Sub
  End Class

  ''' <summary>
  ''' Holds transmit power, receiver sensitivity and an antenna bitmask as one value.
  ''' </summary>
  Protected Class RFIDConfig
    Public TxPower_dBm As Double
    Public RxSens_dBm As Integer
    Public AntennaMask As Integer
    Public Sub New(ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer, ByVal AntennaMask As Integer)
      Me.TxPower_dBm = TxPower_dBm
      Me.RxSens_dBm = RxSens_dBm
      Me.AntennaMask = AntennaMask
    End Sub
  End Class


  ''' <summary>
  ''' ProcessEvent acts on AuthenticationChanged, RFIDStatusChanged, HostStatusChanged,
  ''' HostIPAddressChanged, ReaderSettingsChanged and TagObserved; any other code is dequeued
  ''' without a handler but is still reported through EventProcessed.
  ''' </summary>
  Public Enum SysEventCode
    Initialize = 0
    ReInitialize = 1
    ReaderStartupTimerExpired = 2
    AuthenticationChanged = 3
    StationLogOnChanged = 4
    TagObserved = 5
    TagVerified = 6
    AntennaAlert = 7
    StopSystem = 8
    RFIDStatusChanged = 9
    RFIDConnectionChanged = 10
    HostStatusChanged = 11
    HostIPAddressChanged = 12
    NetworkSettingsChanged = 13
    ReaderSettingsChanged = 14
    ResetFault = 15
    ReaderConnectionStarted = 16
    ReaderConnectionFailed = 17
    ReaderStarted = 18
    ReaderDisconnected = 19
  End Enum

  ''' <summary>
  ''' Data's type depends on the code: a Boolean for the status changes, an AuthenticationReply, a
  ''' TagObservation, a Station, or Nothing for the setter and timer events.
  ''' </summary>
  Public Class SysEvent
    Private mEventCode As SysEventCode
    Private mData As Object

    Public Sub New(ByVal EventCode As SysEventCode, ByVal Data As Object)
      mEventCode = EventCode
      mData = Data
    End Sub

    Public ReadOnly Property EventCode() As SysEventCode
      Get
        Return mEventCode
      End Get
    End Property

    Public ReadOnly Property Data() As Object
      Get
        Return mData
      End Get
    End Property

    ''' <summary>
    ''' The enum formats by name, so SysEvent(HostStatusChanged, True) gives
    ''' "EventCode:HostStatusChanged, Data:True".
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim Result As String

      If mData Is Nothing Then
        Result = String.Format("EventCode:{0}", mEventCode)
      Else
        Result = String.Format("EventCode:{0}, Data:{1}", mEventCode, mData)
      End If

      Return Result
    End Function

  End Class

  ''' <summary>
  ''' ProcessEvent only handles TagObserved in Running and Fault, and only handles
  ''' AuthenticationChanged in Startup, ReaderFault and Idle.
  ''' </summary>
  Public Enum RunState
    Startup = 0
    Idle = 1
    Running = 2
    ReaderFault = 3
    Fault = 4
  End Enum

  ''' <summary>
  ''' Records the target state a handler asked for; ProcessEvent applies it once and then discards
  ''' it.
  ''' </summary>
  Public Class StateChangeRequest
    Private mNewState As RunState

#Region "Public Methods"
    Public Sub New(ByVal NewState As RunState)
      mNewState = NewState
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property NewState() As RunState
      Get
        Return mNewState
      End Get
    End Property
#End Region

    Public Overrides Function ToString() As String
      Return mNewState.ToString
    End Function

  End Class

  Public Class EventError
    Private mMsg As String = ""

#Region "Public Methods"
    ''' <summary>
    ''' The message is built here, so a format string whose placeholders don't match Params throws
    ''' at construction.
    ''' </summary>
    Public Sub New(ByVal Format As String, ByVal ParamArray Params As Object())
      mMsg = String.Format(Format, Params)
    End Sub
#End Region

#Region "Public Properties"

    Public ReadOnly Property Msg() As String
      Get
        Return mMsg
      End Get
    End Property

#End Region

    Public Overrides Function ToString() As String
      Return mMsg
    End Function

  End Class

#End Region

  Protected Const DISPLAY_STATUS_TIME As Integer = 1000
  ''' <summary>
  ''' Bounds the idle wait in ThreadMain so the loop rechecks the queue and the abort request at
  ''' least twice a second.
  ''' </summary>
  Protected Const WakeUpInterval_ms As Integer = 500
  Protected Const MaxMsgHistoryCount As Integer = 100

  ''' <summary>
  ''' Both start as Startup, and the first ChangeState moves the old value into mPrevState.
  ''' </summary>
  Protected mCurState As RunState = RunState.Startup
  Protected mPrevState As RunState = RunState.Startup
  ''' <summary>
  ''' Set only by SetState during a handler and cleared at the end of the same ProcessEvent call.
  ''' </summary>
  Protected mStateChangeReq As StateChangeRequest = Nothing
  Protected mEventError As EventError = Nothing
  ''' <summary>
  ''' When False, a report that the reader is not started causes no state change;
  ''' ReaderStartupTimerCallback sets it and a started-reader report clears it.
  ''' </summary>
  Protected mReaderCanError As Boolean = False
  Protected mSysEventQueue As Utility.BlockingQueue(Of SysEvent)

  Protected mReaderStartupTimer As System.Threading.Timer
  Protected mDisplayProductionCountTimer As System.Threading.Timer
  Protected mCurProdCount As UInteger
  Protected mStation As Station
  Protected mHostCtrl As HostControl
  Protected mReaderCtrl As LLRPControl

  Private Shared mProdCountFilePath As String = Nothing
  Private Shared mSystemManager As SystemManager = Nothing
  ''' <summary>
  ''' Four bytes, indexes 0 to 3, that hold the count for writing; the array also serves as the lock
  ''' object for mCurProdCount.
  ''' </summary>
  Protected Shared ProdCountData(3) As Byte

#Region "Public Properties"

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "SysMgr"
    End Get
  End Property

  Protected Shared ReadOnly Property ProdCountFilePath() As String
    Get
      If (mProdCountFilePath Is Nothing) Then
        mProdCountFilePath = IO.Path.Combine(BitStringUtil.GetDataFolderPath(), "ProdCount.dat")
      End If
      Return mProdCountFilePath
    End Get
  End Property

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' The one SystemManager of the program, created on first use.
  ''' </summary>
  Public Shared Function GetSystemManager() As SystemManager
    If (mSystemManager Is Nothing) Then
      mSystemManager = New SystemManager()
    End If
    Return mSystemManager
  End Function

  Public Sub StartRunning()
    Call Start()
  End Sub

  ''' <summary>
  ''' True when the system thread ended within Timeout_ms.
  ''' </summary>
  Public Function StopRunning(ByVal Timeout_ms As Integer) As Boolean
    Return [Stop](Timeout_ms)
  End Function

  ''' <summary>
  ''' The reader's address changed. Stopped, the reader control drops its connection, and started
  ''' again it connects to the new address; without a connection the next attempt takes it anyway.
  ''' </summary>
  Public Sub ReconnectReader()
    ' The address is stored first so that both the restart and any later connection attempt use
    ' the new one; if Stop does not finish within 5000 ms, Start is not called.
    mReaderCtrl.IPAddress = App.Configuration.ReaderAddress
    If (mReaderCtrl.IsConnected AndAlso mReaderCtrl.Stop(5000)) Then
      Call mReaderCtrl.Start()
    End If
  End Sub

  Public Sub SetRFIDConfigurationChanged()
    ' Queued, so the antenna rebuild runs on the system thread rather than on the caller's.
    Call SignalEvent(SysEventCode.ReaderSettingsChanged, Nothing)
  End Sub

  Public Sub SetHostIPAddressChanged()
    Call SignalEvent(SysEventCode.HostIPAddressChanged, Nothing)
  End Sub

  ''' <summary>
  ''' Resets both the in-memory count and the stored file. Called from the UI thread, so it takes the
  ''' lock that HandleTagRead holds while it counts a tag.
  ''' </summary>
  Public Sub ProductionClear()
    SyncLock ProdCountData
      mCurProdCount = 0
      Call WriteProductionCount(0)
    End SyncLock
  End Sub

#End Region

#Region "Overloaded System Thread Entry Point"
  ''' <summary>
  ''' Startup must run before the first SignalEvent because it creates mSysEventQueue.
  ''' </summary>
  Protected Overrides Sub ThreadMain()
    Dim HndlsToCheck(1) As WaitHandle
    Dim QuitNow As Boolean = False

    Startup()
    Call SignalEvent(SysEventCode.Initialize, Nothing)

    HndlsToCheck(0) = AbortRequestEvent
    ' WaitAny returns on an abort, on new data or after WakeUpInterval_ms; its result is ignored
    ' because each pass re-examines the queue and the abort flag anyway.
    HndlsToCheck(1) = mSysEventQueue.EventDataAvailable

    Do
      Try
        ' The queue is drained fully before checking AbortRequestEvent, so events already queued are
        ' processed before shutdown.
        While (Not mSysEventQueue.IsEmpty)
          Call ProcessEvent(mSysEventQueue.Dequeue)
        End While
        If (AbortRequestEvent.WaitOne(0, False)) Then
          QuitNow = True
        Else
          WaitHandle.WaitAny(HndlsToCheck, WakeUpInterval_ms, False)
        End If
      Catch Ex As Exception
        ' A failure is logged and the loop keeps going, so the thread only ends through the abort
        ' request.
        Call Logger.ENTRY(Logger.LogLevel.ERR_LOG_LVL, "System Thread Caught Exception: {0}", Ex)
        Call Logger.SYSDUMP()
      End Try
    Loop Until QuitNow

    Shutdown()
  End Sub
#End Region

#Region "Startup, Shutdown Methods - Called from System Thread"
  Private Sub Startup()
    Call Logger.Entry(Logger.LogLevel.STARTUP_LOG_LVL, "Startup()")

    ' Created here, before the reader starts, because reader callbacks enqueue into it.
    mSysEventQueue = New Utility.BlockingQueue(Of SysEvent)(MaxMsgHistoryCount)
    ' A missing or unreadable file leaves the count at 0.
    Call ReadProductionCount(mCurProdCount)

    mReaderCtrl = New LLRPControl(App.Configuration.ReaderAddress)
    Call CreateReaderConfig()

    ' Handlers are attached before Start so the reader's first connection report reaches the
    ' queue.
    AddHandler mReaderCtrl.ConnectionStatusChanged, AddressOf Me.mReaderCtrl_ConnectionStatusChanged
    AddHandler mReaderCtrl.TagObserved, AddressOf Me.mReaderCtrl_TagObserved

    Call mReaderCtrl.Start()
  End Sub

  Private Sub Shutdown()
    If (mHostCtrl IsNot Nothing) Then
      ' The host is told to stop before its handler is removed; both controls are then detached so
      ' late callbacks no longer queue events that nothing will drain.
      Call mHostCtrl.StartHost(False, False, False)
      RemoveHandler mHostCtrl.ConnectionStatusChanged, AddressOf Me.mHostCtrl_ConnectionStatusChanged
    End If

    If (mReaderCtrl IsNot Nothing) Then
      RemoveHandler mReaderCtrl.TagObserved, AddressOf Me.mReaderCtrl_TagObserved
      RemoveHandler mReaderCtrl.ConnectionStatusChanged, AddressOf Me.mReaderCtrl_ConnectionStatusChanged
    End If

    Call ShutdownThreads(1000, mHostCtrl, mReaderCtrl)

    Call Logger.Entry(Logger.LogLevel.SHUTDOWN_LOG_LVL, "Shutdown()")
  End Sub
#End Region

#Region "Event Handling, State Machine Update Methods - Called from System Thread"

#Region "Overloaded System Event Queue Processing Method"

  ''' <summary>
  ''' Example: in Idle, HostStatusChanged(False) calls SetState(Startup), EventProcessed reports
  ''' Idle, then ChangeState runs LeaveState (nothing for Idle), EnterState for Startup, and raises
  ''' StateChanged(Idle, Startup).
  ''' </summary>
  Protected Sub ProcessEvent(ByVal Ev As SysEvent)
    Static EventLock As New Object

    Try
      If (mStateChangeReq Is Nothing) Then
        mEventError = Nothing
        SyncLock EventLock
          Select Case (mCurState)
            ' Startup and ReaderFault accept the same events as Idle, so tags are ignored until
            ' the state is Running or Fault.
            Case RunState.Startup, RunState.ReaderFault
              Select Case (Ev.EventCode)
                Case SysEventCode.AuthenticationChanged
                  Call HandleAuthChange(CType(Ev.Data, AuthenticationReply))

                Case SysEventCode.RFIDStatusChanged
                  Call HandleRFIDStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostStatusChanged
                  Call HandleHostStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostIPAddressChanged
                  Call HandleHostIPAddressChanged()

                Case SysEventCode.ReaderSettingsChanged
                  Call HandleReaderSettingsChanged()
              End Select

            Case RunState.Idle
              Select Case (Ev.EventCode)
                Case SysEventCode.AuthenticationChanged
                  Call HandleAuthChange(CType(Ev.Data, AuthenticationReply))

                Case SysEventCode.RFIDStatusChanged
                  Call HandleRFIDStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostStatusChanged
                  Call HandleHostStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostIPAddressChanged
                  Call HandleHostIPAddressChanged()

                Case SysEventCode.ReaderSettingsChanged
                  Call HandleReaderSettingsChanged()
              End Select

            ' An AuthenticationChanged arriving here matches no case and is reported as processed
            ' without effect.
            Case RunState.Running
              Select Case (Ev.EventCode)
                Case SysEventCode.TagObserved
                  Call HandleTagRead(CType(Ev.Data, TagObservation))

                Case SysEventCode.RFIDStatusChanged
                  Call HandleRFIDStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostStatusChanged
                  Call HandleHostStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostIPAddressChanged
                  Call HandleHostIPAddressChanged()

                Case SysEventCode.ReaderSettingsChanged
                  Call HandleReaderSettingsChanged()
              End Select

            Case RunState.Fault
              Select Case (Ev.EventCode)
                Case SysEventCode.TagObserved
                  Call HandleTagRead(CType(Ev.Data, TagObservation))

                Case SysEventCode.RFIDStatusChanged
                  Call HandleRFIDStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostStatusChanged
                  Call HandleHostStatusChange(CBool(Ev.Data))

                Case SysEventCode.HostIPAddressChanged
                  Call HandleHostIPAddressChanged()

                Case SysEventCode.ReaderSettingsChanged
                  Call HandleReaderSettingsChanged()
              End Select

          End Select
        End SyncLock

        If (mEventError Is Nothing) Then
          RaiseEvent EventProcessed(Me, mCurState, Ev)
        Else
          RaiseEvent EventFailed(Me, mCurState, Ev, mEventError.ToString)
        End If
      End If
      ' A pending request always runs a full transition, even to the same state: Running to
      ' Running stops inventory in LeaveState and restarts it in EnterState.
      If (mStateChangeReq IsNot Nothing) Then
        Call ChangeState(mStateChangeReq.NewState)
        mStateChangeReq = Nothing
      End If
    Catch Ex As Exception
      Call Logger.Entry(Logger.LogLevel.ERR_LOG_LVL, "EventProcessingFailure. Excepton caught: {0}", Ex)
      Call Logger.SysDump()
    End Try
  End Sub
#End Region

#Region "Private Overloaded State Change, Event, Error Processing Methods"
  ''' <summary>
  ''' Only records the target; if a handler calls this twice, the last call wins.
  ''' </summary>
  Private Sub SetState(ByVal NewState As RunState)
    mStateChangeReq = New StateChangeRequest(NewState)
  End Sub

  Private Sub SetError(ByVal Format As String, ByVal ParamArray Params As Object())
    mEventError = New EventError(Format, Params)
  End Sub

  ''' <summary>
  ''' mCurState is swapped between the two calls so LeaveState sees the old state and EnterState
  ''' sees the new one.
  ''' </summary>
  Private Sub ChangeState(ByVal NewState As RunState)
    Try
      Call LeaveState()

      mPrevState = mCurState
      mCurState = NewState

      Call EnterState()
      RaiseEvent StateChanged(Me, mPrevState, mCurState)
    Catch ex As Exception
      Call Logger.Entry(Logger.LogLevel.ERR_LOG_LVL, "Change to new state Caught Exception: {0}", ex)
      Call Logger.SysDump()
    End Try

  End Sub

  Private Sub EnterState()
    Try
      ' Every state first refreshes the host with this thread's and the reader's started flags;
      ' Running and Fault then call again with fixed flags. If the host has not been created yet,
      ' this throws, the Try logs it, and the state-specific step is skipped.
      Call mHostCtrl.StartHost(True, IsStarted, mReaderCtrl.IsStarted)

      Select Case (mCurState)
        Case RunState.Idle
          Call mReaderCtrl.StopInventoryWithWait(0)

        Case RunState.Running
          Call mHostCtrl.StartHost(True, True, True)
          Call mReaderCtrl.StartInventory(0)

        Case RunState.Fault
          Call mHostCtrl.StartHost(True, True, False)

        Case RunState.Startup
          ' Do nothing

      End Select
    Catch Ex As Exception
      Call Logger.Entry(Logger.LogLevel.ERR_LOG_LVL, "Enter new state Caught Exception: {0}", Ex)
      Call Logger.SysDump()
    End Try
  End Sub

  Private Sub LeaveState()
    Try
      ' Only leaving Running does work, stopping inventory so that the next state starts from a
      ' stopped reader.
      Select Case (mCurState)
        Case RunState.Running
          Call mReaderCtrl.StopInventoryWithWait(0)

        Case RunState.Startup

        Case RunState.Idle

        Case RunState.ReaderFault

        Case RunState.Fault

      End Select
    Catch Ex As Exception
      Call Logger.Entry(Logger.LogLevel.ERR_LOG_LVL, "Leaving state Caught Exception: {0}", Ex)
      Call Logger.SysDump()
    End Try
  End Sub
#End Region

#Region "RFID Control and Message Processing Methods - Public RFID Event Hadling Methods - Called from System Thread"
  ''' <summary>
  ''' Only enqueues; the work happens later in ProcessEvent on the system thread, so callers on
  ''' other threads never touch the state fields.
  ''' </summary>
  Private Sub SignalEvent(ByVal EventCode As SysEventCode, Optional ByVal Data As Object = Nothing)
    Call mSysEventQueue.Enqueue(New SysEvent(EventCode, Data))
  End Sub

  Private Sub SignalEvent(ByVal Ev As SysEvent)
    Call mSysEventQueue.Enqueue(Ev)
  End Sub

#Region "Host Event Handlers Called by Host Control Thread"
  Protected Sub mHostCtrl_ConnectionStatusChanged(ByVal sender As Object, ByVal IsConnected As Boolean)
    Call SignalEvent(SysEventCode.HostStatusChanged, IsConnected)
  End Sub

  Public Sub mHostCtrl_AuthenticationChanged(ByVal sender As Object, ByVal AuthReply As AuthenticationReply)
    Call SignalEvent(SysEventCode.AuthenticationChanged, AuthReply)
  End Sub

  Private Sub mHostCtrl_StationLogOnChanged(ByVal sender As Object, ByVal Data As Station)
    Call SignalEvent(SysEventCode.StationLogOnChanged, Data)
  End Sub
#End Region

#Region "Reader Event Handlers Called by Reader Control Thread"
  Protected Sub mReaderCtrl_ConnectionStatusChanged(ByVal IsConnected As Boolean)
    Call Me.SignalEvent(SysEventCode.RFIDStatusChanged, IsConnected)
  End Sub

  Public Sub mReaderCtrl_TagObserved(ByVal sender As Object, ByVal TagObs As TagObservation)
    Call Me.SignalEvent(SysEventCode.TagObserved, TagObs)
  End Sub
#End Region

#End Region

#Region "RFID Control and Message Processing Methods - Specific RFID General Event Hadling Methods - Called from System Thread"

  ''' <summary>
  ''' mCurState still holds the old state here because SetState only records a request; a host
  ''' reconnect while Running passes True, then moves to Idle.
  ''' </summary>
  Protected Sub HandleHostStatusChange(ByVal IsConnected As Boolean)
    If (IsConnected) Then
      Call SetState(RunState.Idle)
      Call mHostCtrl.StartHost(True, (mCurState = RunState.Running), mReaderCtrl.IsStarted)
    Else
      Call SetState(RunState.Startup)
    End If
  End Sub

  ''' <summary>
  ''' Runs in every state, so inventory is restarted after a settings change even in Idle or
  ''' Startup.
  ''' </summary>
  Protected Sub HandleReaderSettingsChanged()
    Call mReaderCtrl.StopInventory()
    CreateReaderConfig()
    Call mReaderCtrl.StartInventory(0)
  End Sub

  Protected Sub HandleHostIPAddressChanged()
    Call ModuleHostControl.StartUp(mHostCtrl, App.Configuration.HostUserName, App.Configuration.HostPassword)
  End Sub

  ''' <summary>
  ''' A started, connected reader with a known station leads to Running; connected without a
  ''' station, or disconnected, leads to Idle. A reader that is not started leads to ReaderFault
  ''' only after the startup timer has set mReaderCanError.
  ''' </summary>
  Protected Sub HandleRFIDStatusChange(ByVal IsConnected As Boolean)
    If (mReaderCtrl.IsStarted) Then
      ' The host is created lazily, on the first report of a started reader, because it needs the
      ' reader's ModelName.
      If (mHostCtrl Is Nothing) Then
        ' The host is created on the first report of a started reader because it needs the
        ' reader's ModelName.
        Call CreateHost(mReaderCtrl.ModelName)
      End If
      ' always push to indicate reader was reconnected
      Call mHostCtrl.StartHost(True, True, IsConnected)
      mReaderCanError = False
      Call SetState(If(IsConnected AndAlso mStation IsNot Nothing, RunState.Running, RunState.Idle))
    Else
      If (mReaderCanError) Then
        SetState(RunState.ReaderFault)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Handlers are attached before Start so the host's first status and authentication reports are
  ''' queued.
  ''' </summary>
  Private Sub CreateHost(ByVal ReaderType As String)
    mHostCtrl = New HostControl(App.Configuration.HostUserName, App.Configuration.HostPassword, ReaderType)
    Call mHostCtrl.EnableMsgXferLogging(App.Configuration.DetailedLoggingEnabled)
    AddHandler mHostCtrl.ConnectionStatusChanged, AddressOf Me.mHostCtrl_ConnectionStatusChanged
    AddHandler mHostCtrl.AuthenticationChanged, AddressOf Me.mHostCtrl_AuthenticationChanged
    AddHandler mHostCtrl.StationLogOnChanged, AddressOf Me.mHostCtrl_StationLogOnChanged
    Call mHostCtrl.Start()
  End Sub

  ''' <summary>
  ''' A failed authentication leads to ReaderFault; a success leads to Running only when
  ''' GetStationInfo returns True for the assigned number, and otherwise the state stays as it is.
  ''' </summary>
  Protected Sub HandleAuthChange(ByVal AuthReply As AuthenticationReply)
    If (AuthReply.AuthenticationFailed) Then
      Call SetState(RunState.ReaderFault)
    ElseIf (mHostCtrl.GetStationInfo(AuthReply.AssignedStationNumber, mStation)) Then
      Call mStation.EnableXFerToBackup()
      Call SetState(RunState.Running)
    End If
  End Sub

  ''' <summary>
  ''' Relies on mStation, which HandleAuthChange sets before any state that dispatches tags. An
  ''' accepted tag moves Fault back to Running and adds one to the stored count; a rejected tag
  ''' leads to Fault unless the host is in WantToBeOnLine.
  ''' </summary>
  Protected Sub HandleTagRead(ByVal TagObs As TagObservation)
    TagObs.StationNumber = mStation.StationNum
    If (mHostCtrl.SendTagXferReq(TagObs)) Then
      If (mCurState = RunState.Fault) Then
        Call SetState(RunState.Running)
      End If
      ' The same lock ProductionClear takes, so a clear and an increment cannot interleave between
      ' the counter and the file.
      SyncLock ProdCountData
        mCurProdCount += 1

        Call WriteProductionCount(mCurProdCount)
      End SyncLock

    ElseIf (mHostCtrl.AuthenticationStatus <> AuthenticationStatus.WantToBeOnLine) Then
      Call SetState(RunState.Fault)
    End If

  End Sub

#End Region

#Region "RFID Control and Message Processing Methods - Called from Reader Thread"

  ''' <summary>
  ''' Each True at index Idx enables antenna Idx + 1, so bits set at indexes 0 and 2 configure
  ''' antennas 1 and 3, both with the same power and sensitivity.
  ''' </summary>
  Private Sub CreateReaderConfig()
    Call mReaderCtrl.ClearAntennaConfiguration()

    Dim AntennaEnabled As Boolean() = BitStringUtil.StringToBits(App.Configuration.Enabled_TX_Antennas)

    For Idx As Integer = 0 To (AntennaEnabled.Length - 1)
      If (AntennaEnabled(Idx)) Then
        Call mReaderCtrl.SetAntennaConfiguration(Idx + 1, App.Configuration.RG900_Tx_Power_dBm, App.Configuration.RX_sensitivity_dBm)
      End If
    Next
  End Sub

  ''' <summary>
  ''' The flag is set directly, not through the queue, so the next not-started reader report
  ''' processed after this point yields ReaderFault.
  ''' </summary>
  Private Sub ReaderStartupTimerCallback(ByVal State As Object)
    mReaderCanError = True
    Call SignalEvent(SysEventCode.ReaderStartupTimerExpired, Nothing)
  End Sub

#End Region

#End Region

#Region "Data Processing Methods - Executed in Non-Thread Data Source Specific Context"

#Region "Production Count Storage Methods"
  ''' <summary>
  ''' Returns False with the count at 0 when the file is not valid or reading it throws.
  ''' </summary>
  Protected Function ReadProductionCount(ByRef ProductionCount As UInteger) As Boolean
    Dim Result As Boolean
    Dim TmpData() As Byte
    Dim BReader As Utility.ByteReader

    ProductionCount = 0

    Try
      If (IsValidFile(ProdCountFilePath)) Then
        TmpData = GetByteArray(ProdCountFilePath)
        BReader = New Utility.ByteReader(TmpData)
        ProductionCount = BReader.ReadUInt32
        Result = True
      End If
    Catch ex As Exception
      Logger.ExceptionDump(ProdCountFilePath)
      Logger.SysDump()
    End Try

    Return Result
  End Function

  ''' <summary>
  ''' Stores the count low byte first: 258 (&amp;H102) becomes bytes 02 01 00 00. It fills the
  ''' shared buffer, so callers hold the ProdCountData lock, as both callers here do. Returns False
  ''' if writing the file throws.
  ''' </summary>
  Protected Function WriteProductionCount(ByVal ProductionCount As UInteger) As Boolean
    Const ProdCountOfs As Integer = 0
    Dim Result As Boolean

    Try
      ProdCountData(ProdCountOfs + 3) = CByte((ProductionCount >> 24) And &HFF)
      ProdCountData(ProdCountOfs + 2) = CByte((ProductionCount >> 16) And &HFF)
      ProdCountData(ProdCountOfs + 1) = CByte((ProductionCount >> 8) And &HFF)
      ProdCountData(ProdCountOfs + 0) = CByte(ProductionCount And &HFF)

      Call SetFileData(ProdCountFilePath, ProdCountData)
      Result = True
    Catch ex As Exception
      Logger.SysDump()
    End Try

    Return Result
  End Function

#End Region

#End Region

End Class

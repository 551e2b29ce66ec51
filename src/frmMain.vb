' Main window that starts the shared SystemManager, moves its background events onto the UI
' thread, and shows them in status labels, a tab page and the cart contents grid. Form_Initialize
' runs from OnLoad. It prepares the app and logging, sets the labels to their offline state,
' subscribes the four SystemManager events, starts the manager, and arms the daily count-clear
' timer. Each event handler re-posts itself with BeginInvoke when called off the UI thread, then
' hands off to a matching UI method. Closing the form and opening the options are gated by the
' password dialog, and closing the form stops the manager.
Imports NorthernApex.Logger
Imports NorthernApex
Imports NorthernApex.CabineTRACK.Omega

Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Protected Fields"
    Public Const MaxAntennas As Integer = 4

    ' Time of day at which the tag counts are cleared
    Private ReadOnly CountClearTime As New TimeSpan(0, 1, 30)

    ''' <summary>
    ''' Shared, so every instance of the form refers to the same manager. It is assigned only in
    ''' Form_Initialize, which is why OnFormClosed checks it for Nothing.
    ''' </summary>
    Private Shared mSystemManager As SystemManager
#End Region

#Region "Constructors/Destructors"
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        App2.MainApplication.ApplyFormDefaults(Me)

        ' Show the version in the title
        Me.lblTitle.Text = Me.Text & " v" & My.Application.Info.Version.ToString

        ' The tab pages are switched by code only
        Me.TabControl.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False

    End Sub
#End Region

#Region "Overrides"
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        ' The base call raises the Load event first, so any Load subscribers run before the
        ' manager is started.
        MyBase.OnLoad(e)

        ' Initialize Form
        Form_Initialize()

    End Sub

    ''' <summary>
    ''' The base call raises FormClosing before the password prompt. This method can only set
    ''' e.Cancel to True, so a cancel made by a subscriber is never undone here.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)

        ' Let our base do whatever it does
        MyBase.OnFormClosing(e)

        ' Test for form closing cancel opportunity
        Dim Confirm As Boolean = False
        Dim CheckMe As Boolean = False
        ' All seven CloseReason values are covered. Every close asks for the password except a
        ' Windows shutdown or a Task Manager kill, which must not be blocked by a dialog.
        Select Case e.CloseReason
            Case CloseReason.None, CloseReason.MdiFormClosing, CloseReason.UserClosing,
              CloseReason.FormOwnerClosing, CloseReason.ApplicationExitCall
                CheckMe = True
            Case CloseReason.WindowsShutDown, CloseReason.TaskManagerClosing
                CheckMe = False
        End Select
        If CheckMe Then
            Dim PasswordOk As Boolean
            Dim Cancelled As Boolean = False

            PasswordOk = CheckPasswordEntry(App.Configuration.ShutdownPassword, Cancelled)
            ' The close is cancelled when the dialog is dismissed or the password is wrong. For
            ' example, OK with a wrong password gives PasswordOk False, so Confirm is True.
            Confirm = Cancelled Or PasswordOk = False
        End If

        ' Take opportunity to cancel as needed
        If Confirm Then
            e.Cancel = True
        End If

    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)

        ' Stop the SystemManager if we have one
        If Not mSystemManager Is Nothing Then
            ' This runs before MyBase.OnFormClosed, so the manager is told to stop before
            ' FormClosed subscribers run.
            mSystemManager.StopRunning(5000)
        End If

        ' Let MyBase handle the event
        MyBase.OnFormClosed(e)

    End Sub
#End Region

#Region "Intializations"
    ''' <summary>
    ''' Order matters. App.Initialize comes first because App.Configuration is read later. The
    ''' labels get their offline look before any event can update them. All handlers are attached
    ''' before StartRunning so the manager's first events reach the form.
    ''' </summary>
    Private Sub Form_Initialize()

        ' Prepare the application
        App.Initialize()

        ' Show the loading panel while contacting the core
        Me.ppLoading.Caption = "Contacting Core..."
        Me.ppLoading.Visible = True

        ' Activate Clock
        DisplayTime()

        ' Start logging
        Logger.Initialize()
        Logger.AddListener(New LogFileListener(LogLevel.Info))

        ' Initialize UI
        Me.lblCurGoodTags.Text = "0"
        Me.lblStationNumberValue.Text = ""
        UIUpdateReaderState(False)
        SetCoreStatus(False)
        UIUpdateCounts()

        Me.tmrClockUpdate.Enabled = True

        ' Subscribe to relevant events for the PortalCore's SystemManager
        mSystemManager = SystemManager.GetSystemManager
        AddHandler mSystemManager.StateChanged, AddressOf frmMain_StateChanged
        AddHandler mSystemManager.EventProcessed, AddressOf frmMain_EventProcessed
        AddHandler mSystemManager.EventFailed, AddressOf frmMain_EventFailed
        AddHandler mSystemManager.TagObserved, AddressOf frmMain_TagObserved
        ' Started only after the four handlers are in place.
        mSystemManager.StartRunning()

        ' Schedule the daily clearing of the counts
        ScheduleCountClear()
    End Sub

    Private Sub ClearCartContents()
        Me.dgvCartContents.Rows.Clear()
    End Sub
#End Region

#Region "Menuing System"
    Private Sub btnStopScan_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStopScan.Click
        ' Then shows page 1, the same page used for the Idle and Running states, and blanks the
        ' station caption label (not lblStationNumberValue).
        StopScan(True)
        Me.TabControl.SelectedTabPageIndex = 1
        Me.lblStationNumber.Text = Nothing
    End Sub

    ''' <summary>
    ''' Opens the menu from the button's top-left corner in screen coordinates, unfolding upward and
    ''' to the left.
    ''' </summary>
    Private Sub btnMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMenu.Click
        ' show mnuContextMenu
        Me.cmsMenu.Show(Me.btnMenu.PointToScreen(New Point(0, 0)),
           ToolStripDropDownDirection.AboveLeft)
    End Sub

    Private Sub mnuOptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOptions.Click
        Dim Confirm As Boolean
        Dim Cancelled As Boolean = False

        ' A wrong password still opens the options, with Confirm False passed to frmOptions. Only
        ' dismissing the password dialog skips them.
        Confirm = CheckPasswordEntry(App.Configuration.ShutdownPassword, Cancelled)

        If Not Cancelled Then
            Using frmOpts As New frmOptions(Confirm)
                ' Snapshots the settings before the dialog, so edits made to App.Configuration
                ' while it is open can be detected afterwards.
                Dim oldTxPower As Double = App.Configuration.RG900_Tx_Power_dBm
                Dim oldRxSensitivity As Integer = App.Configuration.RX_sensitivity_dBm
                Dim oldAntennas As String = App.Configuration.Enabled_TX_Antennas
                Dim oldReaderAddress As String = App.Configuration.ReaderAddress
                frmOpts.ShowDialog()

                ' The comparisons are case-sensitive, so a change in letter case alone still
                ' triggers SetRFIDConfigurationChanged.
                If oldTxPower <> App.Configuration.RG900_Tx_Power_dBm OrElse
                 oldRxSensitivity <> App.Configuration.RX_sensitivity_dBm OrElse
                 String.Compare(oldAntennas, App.Configuration.Enabled_TX_Antennas, False) <> 0 Then
                    mSystemManager.SetRFIDConfigurationChanged()
                End If

                ' Only a change to the reader's address reconnects the reader.
                If String.Compare(oldReaderAddress, App.Configuration.ReaderAddress, False) <> 0 Then
                    mSystemManager.ReconnectReader()
                End If
            End Using
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        ' close the application
        Close()
    End Sub
#End Region

#Region "System Event Processing"
#Region "Local SystemManager event handler subroutines"
    Private Sub frmMain_StateChanged(ByVal sender As SystemManager, ByVal OldState As SystemManager.RunState, ByVal NewState As SystemManager.RunState)

        Try
            ' When raised on a worker thread, the handler posts itself to the UI thread without
            ' waiting. On that second call InvokeRequired is False, so the UI method runs. The
            ' other three handlers follow the same pattern.
            If InvokeRequired Then
                BeginInvoke(New SystemManager.StateChangedDelegate(AddressOf frmMain_StateChanged), New Object() {sender, OldState, NewState})
            Else
                ' Setup code to run in UI thread
                FrmMain_StateChanged_UI(OldState, NewState)
            End If
        Catch ex As Exception
            ' Log exceptions that may occur if the UI is closing during this event
            Logger.Log(LogLevel.Debug, "Calling BeginInvoke")
        End Try
    End Sub

    Private Sub frmMain_EventProcessed(ByVal sender As SystemManager, ByVal CurrentState As SystemManager.RunState, ByVal SysEvent As SystemManager.SysEvent)

        Try
            If InvokeRequired Then
                BeginInvoke(New SystemManager.EventProcessedDelegate(AddressOf frmMain_EventProcessed), New Object() {sender, CurrentState, SysEvent})
            Else
                ' Setup code to run in UI thread
                Frm_EventProcessed_UI(CurrentState, SysEvent)
            End If
        Catch ex As Exception
            ' Log exceptions that may occur if the UI is closing during this event
            Logger.Log(LogLevel.Debug, "Calling BeginInvoke")
        End Try
    End Sub

    Private Sub frmMain_EventFailed(ByVal sender As SystemManager, ByVal CurrentState As SystemManager.RunState, ByVal SysEvent As SystemManager.SysEvent, Reason As String)

        Try
            If InvokeRequired Then
                BeginInvoke(New SystemManager.EventFailedDelegate(AddressOf frmMain_EventFailed), New Object() {sender, CurrentState, SysEvent, Reason})
            Else
                ' Setup code to run in UI thread
                FrmEventFailedUI(CurrentState, SysEvent, Reason)
            End If

        Catch ex As Exception
            ' Log exceptions that may occur if the UI is closing during this event
            Logger.Log(LogLevel.Debug, "Calling BeginInvoke")
        End Try
    End Sub

    Private Sub frmMain_TagObserved(ByVal sender As SystemManager, ByVal TagObs As TagObservation)

        Try
            ' The re-posted call does nothing further. Rows are added to the grid only through
            ' EventProcessed with SysEventCode.TagObserved.
            If InvokeRequired Then
                BeginInvoke(New SystemManager.TagObservedDelegate(AddressOf frmMain_TagObserved), New Object() {sender, TagObs})
            End If
        Catch ex As Exception
            ' Log exceptions that may occur if the UI is closing during this event
            Logger.Log(LogLevel.Error, "Exception in frmMain.frmMain_TagObserved: {0}", ex)
        End Try
    End Sub
#End Region

#Region "Framework System Event Handler subs"
    Private Sub FrmMain_StateChanged_UI(ByVal OldState As SystemManager.RunState, ByVal NewState As SystemManager.RunState)

        Select Case OldState
            Case SystemManager.RunState.Startup
            Case SystemManager.RunState.Idle
            Case SystemManager.RunState.Running
            Case SystemManager.RunState.ReaderFault
            Case SystemManager.RunState.Fault
        End Select

        ' Show the page that belongs to the new state
        Select Case NewState
            ' Startup maps to page 0, Idle and Running to page 1, and Fault to page 2. ReaderFault
            ' has no case, so the current page stays.
            Case SystemManager.RunState.Startup
                Me.TabControl.SelectedTabPageIndex = 0
            Case SystemManager.RunState.Idle
                Me.TabControl.SelectedTabPageIndex = 1
            Case SystemManager.RunState.Running
                Me.TabControl.SelectedTabPageIndex = 1
            Case SystemManager.RunState.Fault
                Me.TabControl.SelectedTabPageIndex = 2
        End Select

        SetSystemState(NewState)

    End Sub

    Private Sub Frm_EventProcessed_UI(ByVal CurrentState As SystemManager.RunState, ByVal syEvent As SystemManager.SysEvent)

        ' The type of Data depends on EventCode. A mismatch makes CType throw InvalidCastException.
        Select Case syEvent.EventCode
            Case SystemManager.SysEventCode.AuthenticationChanged
                HandleAuthChange(CType(syEvent.Data, AuthenticationReply))
            Case SystemManager.SysEventCode.StationLogOnChanged
                HandleStationLogOnChange(CType(syEvent.Data, Station))
            Case SystemManager.SysEventCode.TagObserved
                UpdateObservedTagUI(CType(syEvent.Data, TagObservation))
            Case SystemManager.SysEventCode.HostStatusChanged
                ' Data carries the online flag. CBool converts it, so True shows "Core: online" in
                ' green.
                SetCoreStatus(CBool(syEvent.Data))
            Case SystemManager.SysEventCode.RFIDStatusChanged
                UIUpdateReaderState(CBool(syEvent.Data))
            ' These reader connection codes, and any code not listed, change nothing on screen.
            Case SystemManager.SysEventCode.ReaderConnectionStarted,
              SystemManager.SysEventCode.ReaderConnectionFailed,
              SystemManager.SysEventCode.ReaderStarted,
              SystemManager.SysEventCode.ReaderDisconnected
        End Select

    End Sub

    Private Sub FrmEventFailedUI(ByVal CurrentState As SystemManager.RunState,
                                 ByVal syEvent As SystemManager.SysEvent,
                                 ByVal Reason As String)
    End Sub
#End Region


    Protected Sub HandleAuthChange(ByVal AuthReply As AuthenticationReply)
        ' A failed authentication blanks the station, which UIShowStationNumber draws white on
        ' black.
        If AuthReply.AuthenticationFailed Then
            UIShowStationNumber("")
            Exit Sub
        End If

        UIShowStationNumber(CStr(AuthReply.AssignedStationNumber))
    End Sub

    Protected Sub HandleStationLogOnChange(ByVal StnReply As Station)
        ' An empty station leaves the label as it was. Otherwise it shows the number and name, for
        ' example 12 and "Packing" give "12 Packing".
        If Not StnReply.IsEmpty Then
            UIShowStationNumber(String.Format("{0} {1}", StnReply.StationNum.ToString, StnReply.Name))
        End If
    End Sub

#Region "Cart Management"
    Private Sub UpdateObservedTagUI(ByVal TagObs As TagObservation)
        Try
            ' Inserting at index 0 keeps the newest tag at the top. The third column is always the
            ' fixed text "Value3".
            Me.dgvCartContents.Rows.Insert(0, TagObs.Tag.EPC, TagObs.Timestamp.ToString, "Value3")

            UIUpdateCounts()
        Catch ex As Exception
            ' On any failure the count label is left unchanged, because UIUpdateCounts is skipped.
            Logger.Log(LogLevel.Warning, "Log Warning: {0}", ex)
        End Try
    End Sub

    Private Sub StopScan(ByVal ApplicationRequested As Boolean)
    End Sub
#End Region

    ''' <summary>
    ''' Encrypts the typed password with App.EncryptPassword and compares it, ignoring case, with
    ''' the stored encrypted value. Returns True only for OK plus a match. Cancelled is set only
    ''' when the dialog isn't closed with OK and is otherwise left alone, so callers start it at
    ''' False. A wrong password shows a warning whose button choice is ignored, and returns False
    ''' with Cancelled unchanged.
    ''' </summary>
    Protected Function CheckPasswordEntry(ByVal EncryptedValidPassword As String,
                                          Optional ByRef Cancelled As Boolean = False) As Boolean

        Dim status As Boolean = False
        Using frmPass As New frmEnterPassword

            If frmPass.ShowDialog = DialogResult.OK Then
                ' compare input with the stored password
                If String.Compare(App.EncryptPassword(frmPass.Password), EncryptedValidPassword, True) = 0 Then
                    status = True
                Else
                    MessageBox.Show("You must enter the proper password to close the application.", "Incorrect Password", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning)
                End If
            Else
                Cancelled = True
            End If
        End Using

        Return status
    End Function

#End Region

#Region "User Interface Managers"
    Private Sub SetSystemState(ByVal NewState As SystemManager.RunState)
        Select Case NewState
            Case SystemManager.RunState.Startup
            Case SystemManager.RunState.Idle
            Case SystemManager.RunState.Running
            Case SystemManager.RunState.ReaderFault
        End Select
    End Sub

    ''' <summary>
    ''' Null or empty marks "no station" as white on black. Any other text gets the system
    ''' ControlText and Control colours, which Color.FromName looks up as known colour names.
    ''' </summary>
    Private Sub UIShowStationNumber(ByVal StationNumber As String)
        Me.lblStationNumberValue.Text = StationNumber

        If Not String.IsNullOrEmpty(StationNumber) Then
            Me.lblStationNumberValue.ForeColor = Color.FromName("ControlText")
            Me.lblStationNumberValue.BackColor = Color.FromName("Control")
            Exit Sub
        End If

        Me.lblStationNumberValue.ForeColor = Color.White
        Me.lblStationNumberValue.BackColor = Color.Black
    End Sub

    ''' <summary>
    ''' Counts every grid row, with group separators from the current culture, so 1234 rows show as
    ''' "1,234" in an English culture.
    ''' </summary>
    Protected Sub UIUpdateCounts()
        ' Update count information
        Me.lblCurGoodTags.Text = Me.dgvCartContents.Rows.Count.ToString("#,##0")
    End Sub

    ''' <summary>
    ''' The text never changes; only the colours show the state. Online is black on light green,
    ''' offline is white on red.
    ''' </summary>
    Protected Sub UIUpdateReaderState(ByVal OnLine As Boolean)
        Me.lblReaderStatus.Text = "Reader Status"
        Me.lblReaderStatus.ForeColor = If(OnLine, Color.Black, Color.White)

        Me.lblReaderStatus.BackColor = If(Not OnLine, Color.Red, Color.LightGreen)

    End Sub

    ''' <summary>
    ''' Uses the same colour scheme as the reader label, and also puts the state into the text, as
    ''' in "Core: offline".
    ''' </summary>
    Private Sub SetCoreStatus(ByVal OnLine As Boolean)
        Dim status As String = String.Format("Core: {0}", If(OnLine, "online", "offline"))

        Me.lblCoreStatus.Text = status
        Me.lblCoreStatus.ForeColor = If(OnLine, Color.Black, Color.White)
        Me.lblCoreStatus.BackColor = If(OnLine, Color.LightGreen, Color.Red)
    End Sub
#End Region

#Region "Clock and count clearing"
    ''' <summary>
    ''' Works out the milliseconds until the next 00:01:30. At 23:00:00 today's time has passed, so
    ''' the target is tomorrow's, and 1 h 1 min 30 s gives 3,690,000 ms. At 00:00:00 it gives 90,000
    ''' ms. The interval is at most about 86,400,000, which fits in an Integer.
    ''' </summary>
    Private Sub ScheduleCountClear()
        Dim interval As Integer = 0
        Dim clearAt, currentTime As Date
        Dim today As Date = Date.Now
        today = today.Date
        clearAt = today.Add(CountClearTime)
        currentTime = Date.Now

        ' If today's clearing time has passed, use tomorrow's
        If currentTime.CompareTo(clearAt) >= 0 Then
            clearAt = clearAt.AddDays(1)
        End If

        Dim remaining As TimeSpan = clearAt.Subtract(currentTime)
        interval = CInt(remaining.TotalMilliseconds)
        ' A WinForms Timer rejects intervals below 1, so rounding down to zero is clamped.
        If interval < 1 Then
            interval = 1
        End If

        Me.tmrClearCount.Interval = interval
        Me.tmrClearCount.Enabled = True
    End Sub

    Private Sub tmrClearCount_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrClearCount.Tick

        ' The timer is used one-shot. Disabling it first stops a repeat tick with the same
        ' interval, and ScheduleCountClear re-arms it with a freshly computed one.
        Me.tmrClearCount.Enabled = False

        ' clear all tags and the counts
        mSystemManager.ProductionClear()
        ' The grid is cleared here as well as in the manager, and the count label then shows "0".
        Me.dgvCartContents.Rows.Clear()
        UIUpdateCounts()

        ' schedule the next clearing
        ScheduleCountClear()
    End Sub
#End Region

    ''' <summary>
    ''' Refreshes the clock label at the timer's interval, which isn't set in this file.
    ''' </summary>
    Private Sub tmrClockUpdate_Tick(sender As Object, e As EventArgs) Handles tmrClockUpdate.Tick
        DisplayTime()
    End Sub

    Private Sub DisplayTime()
        ' Full weekday name, abbreviated month and a 24-hour time, with names taken from the
        ' current culture.
        Me.lblClockTime.Text = Date.Now.ToString("dddd MMM d, yyyy HH:mm:ss")
    End Sub
End Class

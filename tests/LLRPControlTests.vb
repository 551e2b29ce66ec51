Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports NorthernApex.CabineTRACK.Omega
Imports NorthernApex.RFID.EPCglobal.LLRP

''' <summary>
''' LLRPControl against the reader's stand-in: a listener on 127.0.0.1:5084 that sends tag lines.
''' </summary>
<TestFixture>
Public Class LLRPControlTests

    ''' <summary>
    ''' Reaches the protected ROSpec and tables, and probes the link every 200 ms instead of 60 s.
    ''' </summary>
    Private Class TestControl
        Inherits LLRPControl

        ''' <summary>
        ''' Connects to the loopback address, where StartReader's listener waits. The interval is
        ''' set after the base constructor runs and before Connect calls Start.
        ''' LostLink_IsNoticedAndTheReaderReconnected depends on the short interval, because
        ''' WaitStatus gives up after 5 s without a status change.
        ''' </summary>
        Public Sub New()
            MyBase.New("127.0.0.1")
            mWakeupInterval = 200
        End Sub

        Public ReadOnly Property Spec As ROSpec
            Get
                ' Nothing until the controller builds the ROSpec after StartInventory, which is
                ' why StartInventory_ConfiguresEachEnabledAntennaFromTheReaderTables polls it.
                Return mROSpec
            End Get
        End Property

        ''' <summary>
        ''' {index, dBm} that a power table of these hundredths of a dBm (indexes 1, 2, ...) gives.
        ''' </summary>
        Public Shared Function NearestTx(Lookup_dBm As Double, ParamArray Table As UInt16()) As Double()
            ' Indexes start at 1, one for each table entry. For the table 2900, 3000 the list
            ' holds index 1 = 29.00 dBm and index 2 = 30.00 dBm, so a lookup of 29.5 gives {2,
            ' 30.0}.
            Dim List As New TxPowerList()
            For Idx As Integer = 0 To Table.Length - 1
                List.Add(CUShort(Idx + 1), Table(Idx))
            Next
            ' Both lookups run on the same list, so the index and the dBm can be checked as one
            ' pair; the index comes back as a Double in the array.
            Return {List.GetTxPowerIndex(Lookup_dBm), List.FindClosestTxPower(Lookup_dBm)}
        End Function

        ''' <summary>
        ''' {index, dBm} that a sensitivity table of these offsets above -80 dBm gives.
        ''' </summary>
        Public Shared Function NearestRx(Lookup_dBm As Integer, ParamArray Table As UInt16()) As Integer()
            ' Each value is an offset above -80 dBm: the table 10, 20, 30 holds -70, -60 and -50
            ' dBm at indexes 1 to 3.
            Dim List As New RxSensitivityList()
            For Idx As Integer = 0 To Table.Length - 1
                List.Add(CUShort(Idx + 1), Table(Idx))
            Next
            Return {List.GetRxSensitivityIndex(Lookup_dBm), List.FindClosestRxSensitivity(Lookup_dBm)}
        End Function
    End Class

    ''' <summary>
    ''' Created anew in StartReader and stopped in StopReader, so each test binds the LLRP port
    ''' afresh.
    ''' </summary>
    Private mReader As TcpListener
    Private mCtrl As TestControl
    ''' <summary>
    ''' The accepted connection, and a writer on it that flushes each tag line as soon as it is
    ''' written.
    ''' </summary>
    Private mLink As TcpClient
    Private mWriter As StreamWriter
    ''' <summary>
    ''' Filled by the controller's event handlers on its own threads; the blocking collections let
    ''' the test thread wait, with a timeout, for each value in order of arrival.
    ''' </summary>
    Private mStatus As BlockingCollection(Of Boolean)
    Private mTags As BlockingCollection(Of TagObservation)

    <SetUp>
    Public Sub StartReader()
        ' Listening starts in SetUp, before Connect creates the controller, so the port is open
        ' when the controller first tries it.
        mReader = New TcpListener(IPAddress.Loopback, LLRPComm.LLRP_PORT)
        mReader.Start()
        mStatus = New BlockingCollection(Of Boolean)
        mTags = New BlockingCollection(Of TagObservation)
    End Sub

    <TearDown>
    Public Sub StopReader()
        ' Tests that never call Connect leave mCtrl as Nothing. It is cleared after stopping
        ' because the fixture's fields persist from one test to the next.
        If (mCtrl IsNot Nothing) Then
            mCtrl.Stop(5000)
            mCtrl = Nothing
        End If
        mReader.Stop()
    End Sub

    ''' <summary>
    ''' Starts the controller as the program does and waits until it reports the reader connected.
    ''' </summary>
    Private Sub Connect()
        mCtrl = New TestControl()
        ' The handlers are attached before Start so the first ConnectionStatusChanged(True) cannot
        ' be missed; AcceptLink waits for it.
        AddHandler mCtrl.ConnectionStatusChanged, Sub(IsUp As Boolean) mStatus.Add(IsUp)
        AddHandler mCtrl.TagObserved, Sub(sender As Object, TagObs As TagObservation) mTags.Add(TagObs)
        mCtrl.Start()
        AcceptLink()
    End Sub

    Private Sub AcceptLink()
        ' The accept is bounded to 5 s so that a controller which never connects fails the test
        ' instead of hanging it.
        Dim Accept = mReader.AcceptTcpClientAsync()
        Assert.IsTrue(Accept.Wait(5000), "the controller did not connect")
        mLink = Accept.Result
        ' NewLine is a line feed rather than the platform default, so each tag line ends the same
        ' way everywhere.
        mWriter = New StreamWriter(mLink.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
        Assert.IsTrue(WaitStatus(True), "no ConnectionStatusChanged(True)")
    End Sub

    ''' <summary>
    ''' Takes values in arrival order and skips any that differ from Expected, so an older status
    ''' still queued does not fail the wait. Returns False once 5 s pass with no new value.
    ''' </summary>
    Private Function WaitStatus(Expected As Boolean) As Boolean
        Dim IsUp As Boolean
        Do While (mStatus.TryTake(IsUp, 5000))
            If (IsUp = Expected) Then
                Return True
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Sends the line until a tag is observed (the ROSpec is enabled a moment after StartInventory).
    ''' </summary>
    Private Function SendUntilObserved(Line As String) As TagObservation
        Dim TagObs As TagObservation = Nothing
        ' Up to 50 tries of 100 ms each, about 5 s in all. A line sent before the ROSpec is
        ' enabled raises nothing, so it is sent again.
        For Attempt As Integer = 1 To 50
            mWriter.WriteLine(Line)
            If (mTags.TryTake(TagObs, 100)) Then
                Return TagObs
            End If
        Next
        Assert.Fail("no TagObserved for " & Line)
        Return Nothing
    End Function

    <Test>
    Public Sub Connect_GivesWhatTheReaderReported()
        Connect()

        Assert.AreEqual("Impinj", mCtrl.MfrName)
        Assert.AreEqual("Speedway R420", mCtrl.ModelName)
        Assert.AreEqual(LLRPComm.FIRMWARE_VERSION, mCtrl.FirmwareVersion)
        Assert.AreEqual(LLRPComm.SERIAL_NUMBER, mCtrl.SerialNumber)
        Assert.AreEqual(4, mCtrl.NumAntennas)
        ' Antenna 1 runs at the 29 dBm that InitDevice configures.
        Dim Status As LLRPControl.AntennaStatus = mCtrl.GetAntennaStatus(1)
        Assert.AreEqual(29.0, Status.TxPower_dBm)
        Assert.IsFalse(Status.Active)
        Assert.IsNull(mCtrl.GetAntennaStatus(5))
    End Sub

    <Test>
    Public Sub StartInventory_ConfiguresEachEnabledAntennaFromTheReaderTables()
        Connect()
        ' Only antennas 1 and 3 are configured, so the AISpec must leave out 2 and 4. The values
        ' 30.1 and -75 lie off the table steps, so the asserts check snapping rather than a copy.
        mCtrl.SetAntennaConfiguration(1, 30.1, -75)
        mCtrl.SetAntennaConfiguration(3, 30.1, -75)

        mCtrl.StartInventory(0)

        ' Polled every 20 ms for up to 5 s, because the ROSpec appears on the controller's thread
        ' after StartInventory returns.
        Dim HasSpec As Constraints.ActualValueDelegate(Of Boolean) = Function() mCtrl.Spec IsNot Nothing
        Assert.That(HasSpec, [Is].True.After(5000, 20))
        Dim AI As AISpec = mCtrl.Spec.SubParameters.OfType(Of AISpec)().Single()
        Assert.AreEqual({1US, 3US}, AI.AntennaIDs)
        Dim Configs = AI.SubParameters.OfType(Of InventoryParameterSpec)().Single().SubParameters.Cast(Of AntennaConfiguration)().ToList()
        Assert.AreEqual({1US, 3US}, Configs.Select(Function(C) C.AntennaID))
        For Each Config As AntennaConfiguration In Configs
            ' 30.1 dBm snaps to 30.00 dBm, index 81 of the reader's table (10.00 dBm + 80 steps of
            ' 0.25 dB); -75 dBm lies halfway between -80 (index 1) and -70 (index 2) and goes up.
            Assert.AreEqual(81, Config.RFTransmitter.TransmitPower.Index)
            Assert.AreEqual(2, Config.RFReceiver.ReceiverSensitivity.Index)
        Next
    End Sub

    <Test>
    Public Sub Inventory_ObservesEachNewTIDOncePerStart()
        Connect()
        mCtrl.SetAntennaConfiguration(1, 30, -80)
        mCtrl.SetAntennaConfiguration(2, 30, -80)
        mCtrl.StartInventory(0)

        ' SendUntilObserved may send this line more than once. Any repeat after the first
        ' observation has the same TID and must raise nothing, or the TryTake below would not give
        ' E20002.
        Assert.AreEqual("E20001", SendUntilObserved("E20001 1 E2801105 -50").Tag.EPC)
        mWriter.WriteLine("E20001 1 E2801105 -50")
        mWriter.WriteLine("E20002 2 E2801106 -40")
        Dim TagObs As TagObservation = Nothing
        Assert.IsTrue(mTags.TryTake(TagObs, 5000))
        ' The repeat read came first and raised nothing.
        Assert.AreEqual("E20002", TagObs.Tag.EPC)
        Assert.AreEqual(2, TagObs.Antenna)

        ' A new StartInventory forgets the TIDs already seen, so the same line is observed again.
        mCtrl.StartInventory(0)
        Assert.AreEqual("E20001", SendUntilObserved("E20001 1 E2801105 -50").Tag.EPC)
    End Sub

    <Test>
    Public Sub StartReadTag_ReadsOnTheSameLinkUntilStopReadTagWithWait()
        Connect()
        mCtrl.SetAntennaConfiguration(1, 30, -80)

        mCtrl.StartReadTag(0)
        Assert.AreEqual("E20003", SendUntilObserved("E20003 1 E2801107 -50").Tag.EPC)
        ' After the stop, a tag line must give no observation within 500 ms while no status change
        ' arrives.
        Assert.IsTrue(mCtrl.StopReadTagWithWait(5000))
        mWriter.WriteLine("E20004 1 E2801108 -50")
        Assert.IsFalse(mTags.TryTake(Nothing, 500))
        Assert.AreEqual(0, mStatus.Count, "the link was dropped")
    End Sub

    <Test>
    Public Sub Stop_ClosesTheConnection()
        Connect()

        Assert.IsTrue(mCtrl.Stop(5000))

        mLink.GetStream().ReadTimeout = 5000
        ' A read of zero bytes means the controller closed its end. The 5 s ReadTimeout makes the
        ' read throw instead of hanging if it did not.
        Assert.AreEqual(0, mLink.GetStream().Read(New Byte(0) {}, 0, 1))
    End Sub

    <Test>
    Public Sub LostLink_IsNoticedAndTheReaderReconnected()
        Connect()
        ' The link is checked when the controller's wait times out; let it reach that wait first.
        Thread.Sleep(500)

        ' Closing the test's end is the lost link that the controller must notice.
        mLink.Close()

        Assert.IsTrue(WaitStatus(False), "no ConnectionStatusChanged(False)")
        ' Waits for the controller's new connection and its ConnectionStatusChanged(True).
        AcceptLink()
    End Sub

    <Test>
    Public Sub TxPowerList_SnapsToTheNearestLevelTiesUp()
        ' 29.49 dBm is nearer 29 than 30, and 29.5 ties and goes up. Values below or above the
        ' table clamp to its ends: 10 gives 29 and 32.5 gives 30.
        Assert.AreEqual({1.0, 29.0}, TestControl.NearestTx(29.49, 2900, 3000))
        Assert.AreEqual({2.0, 30.0}, TestControl.NearestTx(29.5, 2900, 3000))
        Assert.AreEqual({1.0, 29.0}, TestControl.NearestTx(10.0, 2900, 3000))
        Assert.AreEqual({2.0, 30.0}, TestControl.NearestTx(32.5, 2900, 3000))
    End Sub

    <Test>
    Public Sub RxSensitivityList_SnapsInDbmAboveMinus80()
        ' -76 dBm is nearest -70 (index 1), -65 ties between -70 and -60 and goes up, and -30 lies
        ' above the top entry, -50, and clamps to it.
        Assert.AreEqual({1, -70}, TestControl.NearestRx(-76, 10, 20, 30))
        Assert.AreEqual({2, -60}, TestControl.NearestRx(-65, 10, 20, 30))
        Assert.AreEqual({3, -50}, TestControl.NearestRx(-30, 10, 20, 30))
    End Sub
End Class

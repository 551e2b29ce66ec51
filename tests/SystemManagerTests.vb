Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' SystemManager with its reader control and the Core's stand-in. The reader's stand-in is a
''' listener on 127.0.0.1:5084: each line it sends is a tag sighting "EPC antenna TID".
''' </summary>
<TestFixture>
Public Class SystemManagerTests

    ''' <summary>
    ''' Reaches the state, the count and the reader's connection event.
    ''' </summary>
    Private Class TestManager
        Inherits SystemManager

        Public ReadOnly States As New List(Of RunState)

        Public Sub New()
            AddHandler StateChanged, Sub(M, OldState, NewState) States.Add(NewState)
        End Sub

        Public ReadOnly Property State As RunState
            Get
                Return mCurState
            End Get
        End Property

        Public ReadOnly Property Count As UInteger
            Get
                Return mCurProdCount
            End Get
        End Property

        Public ReadOnly Property QueueReady As Boolean
            Get
                Return mSysEventQueue IsNot Nothing
            End Get
        End Property

        Public Sub ReaderConnection(IsConnected As Boolean)
            mReaderCtrl_ConnectionStatusChanged(IsConnected)
        End Sub
    End Class

    Private mListener As TcpListener
    Private mReader As TcpClient
    Private mWriter As StreamWriter
    Private mMgr As TestManager

    Private Shared ReadOnly Property DataFile(Name As String) As String
        Get
            Return Path.Combine(App2.BitStringUtil.GetDataFolderPath(), Name)
        End Get
    End Property

    Private Shared Function RecordLines() As String()
        Return If(File.Exists(DataFile("CoreRecord.txt")), File.ReadAllLines(DataFile("CoreRecord.txt")), New String() {})
    End Function

    Private Shared Function WaitFor(Condition As Func(Of Boolean), Optional Timeout_ms As Integer = 10000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If (Watch.ElapsedMilliseconds > Timeout_ms) Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    <SetUp>
    Public Sub SetUp()
        File.Delete(DataFile("VisibilityPortal.xml"))
        App.Initialize()
        File.Delete(DataFile("CoreRecord.txt"))
        File.Delete(DataFile("ProdCount.dat"))
        mListener = New TcpListener(IPAddress.Loopback, 5084)
        mListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        mListener.Start()
    End Sub

    <TearDown>
    Public Sub TearDown()
        If (mMgr IsNot Nothing) Then Assert.IsTrue(mMgr.StopRunning(5000))
        mMgr = Nothing
        If (mReader IsNot Nothing) Then mReader.Close()
        mReader = Nothing
        mListener.Stop()
    End Sub

    Private Sub StartManager()
        mMgr = New TestManager()
        mMgr.StartRunning()
    End Sub

    Private Sub AcceptReader()
        Dim Accept As Task(Of TcpClient) = mListener.AcceptTcpClientAsync()
        Assert.IsTrue(Accept.Wait(10000), "the reader control did not connect")
        mReader = Accept.Result
        mWriter = New StreamWriter(mReader.GetStream()) With {.AutoFlush = True}
    End Sub

    ''' <summary>
    ''' Sends the sighting until the Core's record holds that many lines: sightings sent before the
    ''' inventory has started are not reported, and a repeat of a reported one is not either.
    ''' </summary>
    Private Sub SendTag(Line As String, RecordCount As Integer)
        Assert.IsTrue(WaitFor(Function()
                                  mWriter.WriteLine(Line)
                                  Return WaitFor(Function() RecordLines().Length >= RecordCount, 300)
                              End Function), "the Core did not receive " & Line)
    End Sub

    ' With the reader and the Core up, each tag goes to the Core's record and the production
    ' count in ProdCount.dat grows, least significant byte first.
    <Test>
    Public Sub TagsReachCoreRecordAndProductionCount()
        StartManager()
        AcceptReader()
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Running))

        SendTag("E20000000000000000000001 2 E2801105200000000001", 1)
        SendTag("E20000000000000000000002 3 E2801105200000000002", 2)

        Dim Lines As String() = RecordLines()
        Assert.AreEqual(2, Lines.Length)
        StringAssert.StartsWith("1,E20000000000000000000001,2,", Lines(0))
        StringAssert.StartsWith("1,E20000000000000000000002,3,", Lines(1))
        Assert.IsTrue(WaitFor(Function() File.ReadAllBytes(DataFile("ProdCount.dat")).SequenceEqual(New Byte() {2, 0, 0, 0})))
    End Sub

    ' A restart reads the stored count back (300 is stored as 2C 01 00 00).
    <Test>
    Public Sub RestartReadsProductionCountBack()
        File.WriteAllBytes(DataFile("ProdCount.dat"), New Byte() {&H2C, &H1, 0, 0})
        StartManager()
        Assert.IsTrue(WaitFor(Function() mMgr.Count = 300UI))
    End Sub

    ' The daily clear empties the count and the file.
    <Test>
    Public Sub ProductionClearEmptiesCountAndFile()
        File.WriteAllBytes(DataFile("ProdCount.dat"), New Byte() {5, 0, 0, 0})
        StartManager()
        Assert.IsTrue(WaitFor(Function() mMgr.Count = 5UI))

        mMgr.ProductionClear()
        Assert.AreEqual(0UI, mMgr.Count)
        CollectionAssert.AreEqual(New Byte() {0, 0, 0, 0}, File.ReadAllBytes(DataFile("ProdCount.dat")))
    End Sub

    ' After the reader's address changed in the settings, the reader control connects there.
    <Test>
    Public Sub ReconnectReaderTakesTheNewAddress()
        App.Configuration.ReaderAddress = "127.0.0.2"
        StartManager()
        Assert.IsTrue(WaitFor(Function() mMgr.QueueReady))
        Thread.Sleep(500)
        Assert.IsFalse(mListener.Pending())

        App.Configuration.ReaderAddress = "127.0.0.1"
        mMgr.ReconnectReader()
        AcceptReader()
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Running))

        ' Connected, it drops the link and connects to the new address.
        Dim Second As New TcpListener(IPAddress.Parse("127.0.0.2"), 5084)
        Second.Start()
        Try
            App.Configuration.ReaderAddress = "127.0.0.2"
            mMgr.ReconnectReader()
            Dim Accept As Task(Of TcpClient) = Second.AcceptTcpClientAsync()
            Assert.IsTrue(Accept.Wait(10000), "the reader control did not connect to the new address")
            Accept.Result.Close()
        Finally
            Second.Stop()
        End Try
    End Sub

    ' The Core refuses an empty user name; the manager never runs and sends no tag.
    <Test>
    Public Sub RefusedLogOnNeverRuns()
        App.Configuration.HostUserName = ""
        StartManager()
        AcceptReader()
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.ReaderFault))
        mWriter.WriteLine("E20000000000000000000003 1 E2801105200000000003")
        Thread.Sleep(500)

        CollectionAssert.DoesNotContain(mMgr.States, SystemManager.RunState.Running)
        Assert.AreEqual(0, RecordLines().Length)
    End Sub

    ' A Core that refuses the station's log-on faults the reader; the reader back, with the
    ' station known, runs again, and a tag that the Core then refuses faults the station.
    <Test>
    Public Sub ReaderFaultLeftOnReaderBackAndARefusedTagFaults()
        StartManager()
        AcceptReader()
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Running))

        App.Configuration.HostUserName = ""
        mMgr.SetHostIPAddressChanged()
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.ReaderFault))
        mMgr.ReaderConnection(True)
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Running))

        Assert.IsTrue(WaitFor(Function()
                                  mWriter.WriteLine("E20000000000000000000005 1 E2801105200000000005")
                                  Return WaitFor(Function() mMgr.State = SystemManager.RunState.Fault, 300)
                              End Function), "a refused tag did not fault the station")
        Assert.AreEqual(0, RecordLines().Length)
    End Sub

    ' The reader lost turns Running into Idle; back again, with the station known, the manager
    ' runs again and tags flow.
    <Test>
    Public Sub ReaderBackWhileStationKnownRunsAgain()
        StartManager()
        AcceptReader()
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Running))

        mMgr.ReaderConnection(False)
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Idle))
        mMgr.ReaderConnection(True)
        Assert.IsTrue(WaitFor(Function() mMgr.State = SystemManager.RunState.Running))

        SendTag("E20000000000000000000004 4 E2801105200000000004", 1)
    End Sub
End Class

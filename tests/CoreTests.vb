Imports NorthernApex
Imports NorthernApex.CabineTRACK.Omega
Imports NorthernApex.RFID.EPCglobal.TDS

<TestFixture>
Public Class CoreTests

    ' The TID goes into the log text as "0x" once, then each 16-bit word as four hex digits.
    <Test>
    Public Sub TagActivity_ShowsTIDAsPrefixedHexWords()
        Dim Act As New LLRPControl.TagActivity(New EPCMemory(New OMEGA128(New Byte() {&HAB, &H1})), 2, -50, New List(Of UInt16) From {&HE280US, &HA01US})
        Assert.AreEqual("0xE2800A01", Act.SerializedTIDString)
        Assert.AreEqual("EPC:AB01 Ant:2 RSSI:-50 [TID:0xE2800A01]", Act.ToString())
    End Sub

    ' Without a TID: Nothing rather than "", and no [TID:] part.
    <Test>
    Public Sub TagActivity_WithoutTID()
        Dim Act As New LLRPControl.TagActivity(New EPCMemory(New OMEGA128(New Byte() {&HAB, &H1})), 2, -50, Nothing)
        Assert.IsNull(Act.SerializedTIDString)
        Assert.AreEqual("EPC:AB01 Ant:2 RSSI:-50", Act.ToString())
    End Sub

    ' RFC 2286's second HMAC-RIPEMD160 case, in Base64.
    <Test>
    Public Sub HMACRIPEMD160_MatchesTheRFCTestCase()
        Assert.AreEqual("3abAITpIWp4k9HQgZKfwM7Q8QGk=", Security.EncryptStringHMACRIPEMD160("what do ya want for nothing?", "Jefe"))
    End Sub

    ' A stop that no controller thread confirms times out and leaves a warning in the log file,
    ' with the listener frmMain sets up (level Info).
    <Test>
    Public Sub StopInventoryWithWait_TimeoutWritesWarningToLog()
        Logger.Initialize()
        Logger.AddListener(New LogFileListener(Logger.LogLevel.Info))
        Dim Ctrl As New LLRPControl("127.0.0.1")

        Assert.IsFalse(Ctrl.StopInventoryWithWait(10))
        Dim LogText As String = File.ReadAllText(Path.Combine(App2.BitStringUtil.GetDataFolderPath(), "VisibilityPortal.log"))
        StringAssert.Contains("Warning <LLRPComm> Failed to terminate the inventory", LogText)
    End Sub
End Class

' Stand-in for the maker's library NorthernApex (LLRP protocol): LLRPComm, the link to the RFID
' reader, with a plain stand-in of the reader itself.
' The reader is whatever listens on the reader's address at LLRP's port 5084, for example
' `nc -lk 127.0.0.1 5084`. LLRPComm answers the requests itself, as a 4-antenna reader with the
' codes, firmware version, serial number and tables below would. The socket carries only the tag
' sightings: each text line the reader sends is one sighting,
'     <EPC hex> [<antenna 1-4> [<serialized TID hex> [<peak RSSI dBm>]]]
'     e.g.  E2003412AB 2 E2801105200074E1 -55
' separated by spaces. The EPC is whole bytes, the TID whole 16-bit words. Left out, the antenna
' is 1, the TID empty and the RSSI 0. While an ROSpec is added and enabled, each sighting on an
' antenna of its AISpec is reported as an RO_ACCESS_REPORT with one TagReportData; a sighting on
' any other antenna is dropped, as the reader would not have seen it, and so is a line that can't
' be read, which is logged. When the reader closes the connection, IsConnected turns False.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports NorthernApex.RFID.Impinj.LLRP

Namespace Global.NorthernApex.RFID.EPCglobal.LLRP
    Public Class LLRPComm
        Public Const LLRP_PORT As Integer = 5084
        Public Const CONNECT_TIMEOUT_MS As Integer = 3000

        ' Manufacturer and model codes
        Public Const IMPINJ_MFR_NAME_CODE As UInt32 = 1
        Public Const INTELLIGENT_REASONING_SYSTEMS_MFR_NAME_CODE As UInt32 = 2
        Public Const IMPINJ_MODEL_NAME_CODE_E310 As UInt32 = 1
        Public Const IMPINJ_MODEL_NAME_CODE_R420 As UInt32 = 2
        Public Const IMPINJ_MODEL_NAME_CODE_R220 As UInt32 = 3

        ' The reader this stand-in is
        Public Const NUM_ANTENNAS As UInt16 = 4
        Public Const FIRMWARE_VERSION As String = "1.0.0"
        Public Const SERIAL_NUMBER As String = "0000-0001"
        Public Shared ReadOnly MAC_ADDRESS As Byte() = {&H2, &H0, &H0, &H0, &H0, &H1}

        Public Event OnROAccessReportReceived(sender As LLRPComm, ROAccessReport As RO_ACCESS_REPORT)
        Public Event OnReaderEventNotification(sender As LLRPComm, ReaderEventNtfData As ReaderEventNotificationData)
        Public Event OnKeepAlive(sender As LLRPComm)

        ' Nothing while there is no connection
        Private mClient As TcpClient
        Private mROSpec As ROSpec
        Private mROSpecEnabled As Boolean

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return (mClient IsNot Nothing)
            End Get
        End Property

        Public Function Connect(Address As String) As Boolean
            Dim Client As New TcpClient()
            Try
                If (Not Client.ConnectAsync(Address, LLRP_PORT).Wait(CONNECT_TIMEOUT_MS)) Then
                    Client.Close()
                    Return False
                End If
            Catch ex As Exception
                ' Nothing listens there, or the address can't be resolved
                Client.Close()
                Return False
            End Try

            mClient = Client
            Dim ReaderThread As New Thread(Sub() Me.ReadSightings(Client))
            ReaderThread.IsBackground = True
            ReaderThread.Start()
            Return True
        End Function

        Public Sub Disconnect()
            Dim Client As TcpClient = Interlocked.Exchange(mClient, Nothing)
            If (Client IsNot Nothing) Then
                Client.Close()
            End If
        End Sub

        Public Function GetConnectionStatus(ByRef IPAddress As UInt16, ByRef Port As UInt16) As Boolean
            Port = LLRP_PORT
            Return Me.IsConnected
        End Function

        ''' <summary>
        ''' Answers the configuration, extension, capabilities and close-connection requests as the
        ''' reader would. False, with no response, when there is no connection.
        ''' </summary>
        Public Function SendMessage(Request As Message, ByRef Response As Message, ByRef [Error] As ERROR_MESSAGE) As Boolean
            Response = Nothing
            [Error] = Nothing
            If (Not Me.IsConnected) Then
                Return False
            End If

            If (TypeOf Request Is IMPINJ_ENABLE_EXTENSIONS) Then
                Response = New IMPINJ_ENABLE_EXTENSIONS_RESPONSE()
            ElseIf (TypeOf Request Is SET_READER_CONFIG) Then
                Response = New SET_READER_CONFIG_RESPONSE()
            ElseIf (TypeOf Request Is GET_READER_CAPABILITIES) Then
                Response = Me.ReaderCapabilities()
            ElseIf (TypeOf Request Is CLOSE_CONNECTION) Then
                Response = New CLOSE_CONNECTION_RESPONSE()
            End If
            Return (Response IsNot Nothing)
        End Function

        ''' <summary>
        ''' The reader's identification: its MAC address.
        ''' </summary>
        Public Function GetReaderConfig(RequestedData As GetReaderConfigRequestedData, ByRef Params As List(Of Parameter), AntennaId As UInt16, GPIPortNum As UInt16, GPOPortNum As UInt16) As Boolean
            Params = New List(Of Parameter)
            If (Not Me.IsConnected) Then
                Return False
            End If

            Params.Add(New Identification(IdentificationType.MACAddress_0, MAC_ADDRESS))
            Return True
        End Function

        Public Function ClearOpList() As Boolean
            Return Me.IsConnected
        End Function

        Public Function DeleteAllSpecs(Timeout_ms As Integer) As Boolean
            mROSpecEnabled = False
            mROSpec = Nothing
            Return Me.IsConnected
        End Function

        ''' <summary>
        ''' No AccessSpec is ever added, so there is none to delete.
        ''' </summary>
        Public Function DeleteAccessSpec(AccessSpecID As UInt32) As Boolean
            Return Me.IsConnected
        End Function

        Public Function AddROSpec(Spec As ROSpec) As Boolean
            mROSpecEnabled = False
            mROSpec = Spec
            Return Me.IsConnected
        End Function

        Public Function EnableROSpec(ROSpecID As UInt32) As Boolean
            If ((mROSpec Is Nothing) OrElse (mROSpec.ROSpecID <> ROSpecID)) Then
                Return False
            End If
            mROSpecEnabled = True
            Return Me.IsConnected
        End Function

        Private Function ReaderCapabilities() As GET_READER_CAPABILITIES_RESPONSE
            Dim GDC As New GeneralDeviceCapabilities()
            GDC.MaxNumberOfAntennaSupported = NUM_ANTENNAS
            GDC.DeviceManufacturerName = IMPINJ_MFR_NAME_CODE
            GDC.ModelName = IMPINJ_MODEL_NAME_CODE_R420
            GDC.ReaderFirmwareVersion = FIRMWARE_VERSION
            ' dB above -80 dBm: index 1 is 0 (-80 dBm), indexes 2 to 42 are 10 to 50 (-70 to -30 dBm)
            GDC.ReceiveSensitivityTableEntry.Add(New ReceiveSensitivityTableEntry(1, 0))
            For Index As UInt16 = 2 To 42
                GDC.ReceiveSensitivityTableEntry.Add(New ReceiveSensitivityTableEntry(Index, Index + 8))
            Next

            ' Hundredths of a dBm: index 1 is 10.00 dBm, up in 0.25 dB steps to index 91 at 32.50 dBm
            Dim UBC As New UHFBandCapabilities()
            For Index As UInt16 = 1 To 91
                UBC.TransmitPowerLevelTableEntry.Add(New TransmitPowerLevelTableEntry(Index, 975 + 25 * Index))
            Next
            Dim RC As New RegulatoryCapabilities()
            RC.SubParameters.Add(UBC)

            Dim Res As New GET_READER_CAPABILITIES_RESPONSE()
            Res.SubParameters.Add(GDC)
            Res.SubParameters.Add(RC)
            Res.SubParameters.Add(New ImpinjDetailedVersion(SERIAL_NUMBER))
            Return Res
        End Function

        Private Sub ReadSightings(Client As TcpClient)
            Try
                Using Reader As New StreamReader(Client.GetStream())
                    Dim Line As String = Reader.ReadLine()
                    Do While (Line IsNot Nothing)
                        Me.HandleSighting(Line)
                        Line = Reader.ReadLine()
                    Loop
                End Using
            Catch ex As Exception
                ' The stream fails once Disconnect has closed the client
            End Try
            ' The reader closed the connection: it is lost, unless Disconnect and Connect replaced it
            Interlocked.CompareExchange(mClient, Nothing, Client)
            Client.Close()
        End Sub

        Private Sub HandleSighting(Line As String)
            Dim Report As New RO_ACCESS_REPORT()
            Try
                Report.TagReportData.Add(ReadSighting(Line))
            Catch ex As Exception
                Logger.LogWarning("<LLRPComm> Dropped unreadable tag line <{0}>: {1}", Line, ex.Message)
                Return
            End Try

            ' Only the antennas in the enabled ROSpec's AISpec take part in the inventory
            Dim Spec As ROSpec = mROSpec
            If (mROSpecEnabled AndAlso (Spec IsNot Nothing) AndAlso Spec.SubParameters.OfType(Of AISpec)().Any(Function(AI) AI.AntennaIDs.Contains(Report.TagReportData(0).AntennaID))) Then
                RaiseEvent OnROAccessReportReceived(Me, Report)
            End If
        End Sub

        ''' <summary>
        ''' Throws when the line does not have the format at the top of this file.
        ''' </summary>
        Private Shared Function ReadSighting(Line As String) As TagReportData
            Dim Fields As String() = Line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If ((Fields.Length < 1) OrElse (Fields.Length > 4)) Then
                Throw New FormatException("expected: EPC [antenna [TID [RSSI]]]")
            End If

            Dim TRD As New TagReportData()
            TRD.EPC = HexBytes(Fields(0))
            TRD.AntennaID = If(Fields.Length > 1, UInt16.Parse(Fields(1)), 1US)
            If ((TRD.AntennaID < 1) OrElse (TRD.AntennaID > NUM_ANTENNAS)) Then
                Throw New FormatException("no such antenna")
            End If
            If (Fields.Length > 2) Then
                Dim TID As Byte() = HexBytes(Fields(2))
                If (TID.Length Mod 2 <> 0) Then
                    Throw New FormatException("the TID is not whole words")
                End If
                For Idx As Integer = 0 To TID.Length - 1 Step 2
                    TRD.SerializedTID.Add(CUShort((CInt(TID(Idx)) << 8) Or TID(Idx + 1)))
                Next
            End If
            TRD.PeakRSSI = If(Fields.Length > 3, SByte.Parse(Fields(3)), 0)
            Return TRD
        End Function

        Private Shared Function HexBytes(Hex As String) As Byte()
            If (Hex.Length Mod 2 <> 0) Then
                Throw New FormatException("odd number of hex digits")
            End If
            Dim Bytes(Hex.Length \ 2 - 1) As Byte
            For Idx As Integer = 0 To Bytes.Length - 1
                Bytes(Idx) = Byte.Parse(Hex.Substring(2 * Idx, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
            Next
            Return Bytes
        End Function
    End Class
End Namespace

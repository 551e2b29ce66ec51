' Stand-in for the maker's library NorthernApex (LLRP protocol): the LLRP parameters and enums that
' LLRPControl builds and reads, as plain classes with public fields. There is no wire encoding:
' LLRPComm takes and hands out these objects as they are.

Namespace Global.NorthernApex.RFID.EPCglobal.LLRP
    Public Enum ParameterTypeNum As UInt16
        GeneralDeviceCapabilities = 137
        RegulatoryCapabilities = 143
        UHFBandCapabilities = 144
        Identification = 218
        C1G2LLRPCapabilities = 327
        Custom = 1023
    End Enum

    Public Enum GetReaderConfigRequestedData
        Identification_ = 1
    End Enum
    Public Enum IdentificationType
        MACAddress_0 = 0
        EPC_1 = 1
    End Enum
    Public Enum NotificationEventType
        GPI_0_event = 0
        GPO_1_event = 1
        ROSpec_Event_2 = 2
        Reader_Exception_Event_5 = 5
    End Enum
    Public Enum AirProtocols
        EPCGlobalClass1Gen2 = 1
    End Enum
    Public Enum ROSpecState
        ''' <summary>
        ''' LLRP defines Disabled, Inactive and Active; only Disabled is here, so an ROSpec built
        ''' against this stub can't carry another state.
        ''' </summary>
        Disabled
    End Enum
    Public Enum ROSpecStartTriggerType
        Immediate = 1
    End Enum
    Public Enum ROSpecStopTriggerType
        Null
        Duration
    End Enum
    Public Enum AISpecStopTriggerType
        Null
        Duration
    End Enum
    Public Enum ROReportTriggerType
        Upon_N_Tags_Or_End_Of_AISpec_Or_End_Of_ROSpec = 2
    End Enum
    ''' <summary>
    ''' LLRP also has an Active state for an AccessSpec; only Disabled is here.
    ''' </summary>
    Public Enum AccessSpecState
        Disabled
    End Enum
    Public Enum AccessSpecStopTriggerType
        Operation_Count = 1
    End Enum
    Public Enum AccessReportTriggerType
        Whenever_ROReport_Is_Generated
    End Enum
    Public Enum C1G2MemoryBank
        EPC_Memory = 1
    End Enum

    ''' <summary>
    ''' ParameterTypeNum is set by the parameters that are looked up by it; it is 0 for the others.
    ''' </summary>
    Public Class Parameter
        Public ReadOnly ParameterTypeNum As ParameterTypeNum
        Public SubParameters As New List(Of Parameter)

        Public Sub New()
        End Sub
        Protected Sub New(TypeNum As ParameterTypeNum)
            Me.ParameterTypeNum = TypeNum
        End Sub
    End Class

    Public Class Identification
        Inherits Parameter
        Public IDType As IdentificationType
        Public ReaderID As List(Of Byte)

        Public Sub New(IDType As IdentificationType, ReaderID As IEnumerable(Of Byte))
            MyBase.New(ParameterTypeNum.Identification)
            Me.IDType = IDType
            Me.ReaderID = New List(Of Byte)(ReaderID)
        End Sub
    End Class

    ' The capabilities
    Public Class GeneralDeviceCapabilities
        Inherits Parameter
        Public MaxNumberOfAntennaSupported As UInt16
        Public DeviceManufacturerName As UInt32
        Public ModelName As UInt32
        Public ReaderFirmwareVersion As String
        Public ReceiveSensitivityTableEntry As New List(Of ReceiveSensitivityTableEntry)

        Public Sub New()
            MyBase.New(ParameterTypeNum.GeneralDeviceCapabilities)
        End Sub
    End Class

    ''' <summary>
    ''' ReceiveSensitivityValue is in dB above the reader's floor of -80 dBm.
    ''' </summary>
    Public Class ReceiveSensitivityTableEntry
        Inherits Parameter
        Public Index As UInt16
        Public ReceiveSensitivityValue As UInt16

        Public Sub New(Index As UInt16, ReceiveSensitivityValue As UInt16)
            Me.Index = Index
            Me.ReceiveSensitivityValue = ReceiveSensitivityValue
        End Sub
    End Class

    Public Class RegulatoryCapabilities
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterTypeNum.RegulatoryCapabilities)
        End Sub
    End Class

    Public Class UHFBandCapabilities
        Inherits Parameter
        Public TransmitPowerLevelTableEntry As New List(Of TransmitPowerLevelTableEntry)

        Public Sub New()
            MyBase.New(ParameterTypeNum.UHFBandCapabilities)
        End Sub
    End Class

    ''' <summary>
    ''' TransmitPowerValue is in hundredths of a dBm.
    ''' </summary>
    Public Class TransmitPowerLevelTableEntry
        Inherits Parameter
        Public Index As UInt16
        ''' <summary>
        ''' Unsigned here, while LLRP defines this value as a signed short, so a power below 0 dBm
        ''' can't be held.
        ''' </summary>
        Public TransmitPowerValue As UInt16

        Public Sub New(Index As UInt16, TransmitPowerValue As UInt16)
            Me.Index = Index
            Me.TransmitPowerValue = TransmitPowerValue
        End Sub
    End Class

    ''' <summary>
    ''' Empty here, while LLRP's parameter has fields such as whether block erase and block write
    ''' are supported and how many select filters one query may take.
    ''' </summary>
    Public Class C1G2LLRPCapabilities
        Inherits Parameter
    End Class

    ' The reader configuration
    Public Class ReaderEventNotificationSpec
        Inherits Parameter
        Public EventNotificationState As New List(Of EventNotificationState)
    End Class

    Public Class EventNotificationState
        Inherits Parameter
        Public EventType As NotificationEventType
        Public NotificationState As Boolean

        Public Sub New(EventType As NotificationEventType, NotificationState As Boolean)
            Me.EventType = EventType
            Me.NotificationState = NotificationState
        End Sub
    End Class

    Public Class AntennaConfiguration
        Inherits Parameter
        Public AntennaID As UInt16
        Public RFReceiver As New RFReceiver()
        Public RFTransmitter As New RFTransmitter()
        Public AirProtocolInventoryCommandSettings As New List(Of Parameter)

        Public Sub New(AntennaID As UInt16)
            Me.AntennaID = AntennaID
        End Sub
    End Class

    Public Class RFReceiver
        Inherits Parameter
        Public ReceiverSensitivity As ReceiverSensitivity
    End Class

    Public Class RFTransmitter
        Inherits Parameter
        Public TransmitPower As TransmitPower
    End Class

    ''' <summary>
    ''' Index into the reader's receive sensitivity table.
    ''' </summary>
    Public Class ReceiverSensitivity
        Inherits Parameter
        Public Index As UInt16

        Public Sub New(Index As UInt16)
            Me.Index = Index
        End Sub
    End Class

    ''' <summary>
    ''' Index into the reader's transmit power table.
    ''' </summary>
    Public Class TransmitPower
        Inherits Parameter
        Public HopTableID As UInt16
        Public ChannelIndex As UInt16
        Public Index As UInt16

        Public Sub New(HopTableID As UInt16, ChannelIndex As UInt16, Index As UInt16)
            Me.HopTableID = HopTableID
            Me.ChannelIndex = ChannelIndex
            Me.Index = Index
        End Sub
    End Class

    Public Class C1G2InventoryCommand
        Inherits Parameter
        Public TagInventoryStateAware As Boolean

        Public Sub New(TagInventoryStateAware As Boolean)
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub
    End Class

    ''' <summary>
    ''' Empty here; in LLRP this parameter carries the session, the tag population and the tag
    ''' transit time.
    ''' </summary>
    Public Class C1G2SingulationControl
        Inherits Parameter
    End Class

    Public Class C1G2RFControl
        Inherits Parameter
        Public ModeIndex As UInt16
        Public Tari As UInt16
        ''' <summary>
        ''' LLRP's C1G2RFControl has only the mode index and Tari; there the session belongs to
        ''' C1G2SingulationControl.
        ''' </summary>
        Public Session As UInt16

        Public Sub New(ModeIndex As UInt16, Tari As UInt16, Session As UInt16)
            Me.ModeIndex = ModeIndex
            Me.Tari = Tari
            Me.Session = Session
        End Sub
    End Class

    ' The ROSpec
    Public Class ROSpec
        Inherits Parameter
        Public ROSpecID As UInt32
        Public Priority As Byte
        Public CurrentState As ROSpecState

        Public Sub New(ROSpecID As UInt32, Priority As Byte, CurrentState As ROSpecState)
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
        End Sub
    End Class

    Public Class ROBoundarySpec
        Inherits Parameter
        Public ROSpecStartTrigger As ROSpecStartTrigger
        Public ROSpecStopTrigger As ROSpecStopTrigger
    End Class

    Public Class ROSpecStartTrigger
        Inherits Parameter
        Public TriggerType As ROSpecStartTriggerType

        Public Sub New(TriggerType As ROSpecStartTriggerType)
            Me.TriggerType = TriggerType
        End Sub
    End Class

    Public Class ROSpecStopTrigger
        Inherits Parameter
        Public TriggerType As ROSpecStopTriggerType
        Public DurationTriggerValue As UInt32

        Public Sub New(TriggerType As ROSpecStopTriggerType, DurationTriggerValue As UInt32)
            Me.TriggerType = TriggerType
            Me.DurationTriggerValue = DurationTriggerValue
        End Sub
    End Class

    Public Class AISpec
        Inherits Parameter
        ''' <summary>
        ''' In LLRP an antenna ID of 0 in this list stands for all the reader's antennas. LLRPComm
        ''' matches a sighting's antenna only against the IDs listed, and a sighting's antenna is
        ''' always 1 to 4, so a 0 here lets no sighting through.
        ''' </summary>
        Public AntennaIDs As New List(Of UInt16)
    End Class

    Public Class AISpecStopTrigger
        Inherits Parameter
        Public TriggerType As AISpecStopTriggerType
        Public DurationTrigger As UInt32

        Public Sub New(TriggerType As AISpecStopTriggerType, DurationTrigger As UInt32)
            Me.TriggerType = TriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub
    End Class

    Public Class InventoryParameterSpec
        Inherits Parameter
        Public InventoryParameterSpecID As UInt16
        Public ProtocolID As AirProtocols

        Public Sub New(InventoryParameterSpecID As UInt16, ProtocolID As AirProtocols)
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub
    End Class

    Public Class ROReportSpec
        Inherits Parameter
        Public ROReportTrigger As ROReportTriggerType
        Public N As UInt16

        Public Sub New(ROReportTrigger As ROReportTriggerType, N As UInt16)
            Me.ROReportTrigger = ROReportTrigger
            Me.N = N
        End Sub
    End Class

    Public Class TagReportContentSelector
        Inherits Parameter
        Public EnableROSpecID As Boolean
        Public EnableSpecIndex As Boolean
        Public EnableInventoryParameterSpecID As Boolean
        Public EnableAntennaID As Boolean
        Public EnableChannelIndex As Boolean
        Public EnablePeakRSSI As Boolean
        Public EnableFirstSeenTimestamp As Boolean
        Public EnableLastSeenTimestamp As Boolean
        Public EnableTagSeenCount As Boolean
        Public EnableAccessSpecID As Boolean
    End Class

    Public Class C1G2EPCMemorySelector
        Inherits Parameter
        Public EnableCRC As Boolean
        Public EnablePCBits As Boolean

        Public Sub New(EnableCRC As Boolean, EnablePCBits As Boolean)
            Me.EnableCRC = EnableCRC
            Me.EnablePCBits = EnablePCBits
        End Sub
    End Class

    ' The AccessSpec
    Public Class AccessSpec
        Inherits Parameter
        Public AccessSpecID As UInt32
        Public AntennaID As UInt16
        Public ProtocolID As AirProtocols
        Public CurrentState As AccessSpecState
        Public ROSpecID As UInt32

        Public Sub New(AccessSpecID As UInt32, AntennaID As UInt16, ProtocolID As AirProtocols, CurrentState As AccessSpecState, ROSpecID As UInt32)
            Me.AccessSpecID = AccessSpecID
            Me.AntennaID = AntennaID
            Me.ProtocolID = ProtocolID
            Me.CurrentState = CurrentState
            Me.ROSpecID = ROSpecID
        End Sub
    End Class

    Public Class AccessSpecStopTrigger
        Inherits Parameter
        Public TriggerType As AccessSpecStopTriggerType
        Public OperationCountValue As UInt16

        Public Sub New(TriggerType As AccessSpecStopTriggerType, OperationCountValue As UInt16)
            Me.TriggerType = TriggerType
            Me.OperationCountValue = OperationCountValue
        End Sub
    End Class

    Public Class C1G2TagSpec
        Inherits Parameter
    End Class

    Public Class C1G2TargetTag
        Inherits Parameter
        Public MB As C1G2MemoryBank
        Public Match As Boolean
        Public Pointer As UInt16
        Public TagMaskBits As UInt16
        Public TagMask As Byte()
        Public TagDataBits As UInt16
        Public TagData As Byte()

        Public Sub New(MB As C1G2MemoryBank, Match As Boolean, Pointer As UInt16, TagMaskBits As UInt16, TagMask As Byte(), TagDataBits As UInt16, TagData As Byte())
            Me.MB = MB
            Me.Match = Match
            Me.Pointer = Pointer
            Me.TagMaskBits = TagMaskBits
            Me.TagMask = TagMask
            Me.TagDataBits = TagDataBits
            Me.TagData = TagData
        End Sub
    End Class

    Public Class AccessCommand
        Inherits Parameter
    End Class

    Public Class C1G2Read
        Inherits Parameter
        Public OpSpecID As UInt16
        Public AccessPassword As UInt32
        Public MB As C1G2MemoryBank
        Public WordPointer As UInt16
        Public WordCount As UInt16

        Public Sub New(OpSpecID As UInt16, AccessPassword As UInt32, MB As C1G2MemoryBank, WordPointer As UInt16, WordCount As UInt16)
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
            Me.MB = MB
            Me.WordPointer = WordPointer
            Me.WordCount = WordCount
        End Sub
    End Class

    Public Class AccessReportSpec
        Inherits Parameter
        Public AccessReportTrigger As AccessReportTriggerType

        Public Sub New(AccessReportTrigger As AccessReportTriggerType)
            Me.AccessReportTrigger = AccessReportTrigger
        End Sub
    End Class

    ' The reports
    ''' <summary>
    ''' One tag sighting: EPC bytes, antenna, peak RSSI in dBm and the serialized TID words (empty
    ''' when the TID was not reported).
    ''' </summary>
    Public Class TagReportData
        Inherits Parameter
        Public EPC As Byte()
        Public AntennaID As UInt16
        Public PeakRSSI As SByte
        Public SerializedTID As New List(Of UInt16)
    End Class

    ''' <summary>
    ''' Empty here; in LLRP this parameter carries a timestamp and the event parameters, such as a
    ''' GPI, ROSpec or reader exception event.
    ''' </summary>
    Public Class ReaderEventNotificationData
        Inherits Parameter
    End Class
End Namespace

' Drives an LLRP RFID reader from one background thread. The public methods only enqueue CtrlEvent
' commands, and ThreadMain connects, initializes the reader, drains the command queue and turns
' queued tag reports into TagActivity objects. The reader's report callback feeds whole tag lists
' into mTagEventQueue, and HandleProductTags deduplicates them by serialized TID through mTagMgr,
' raising TagObserved only for tags not yet seen. Initialization runs in a fixed order:
' identification and capability tables come first because the power and sensitivity lookups used
' by configuration and ROSpec building depend on them. Per-antenna settings in mAntennaConfig are
' snapped to the reader's nearest table entries whenever a ROSpec is built at a read start. A lost
' connection, noticed on an idle wake-up, moves the state to Faulted and tears down the link so
' the next pass reconnects.
Imports System.Threading
Imports NorthernApex.CabineTRACK.Omega
Imports NorthernApex.Logger
Imports NorthernApex.RFID.EPCglobal.LLRP
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.Impinj.LLRP
Imports NorthernApex.Threading
Imports NorthernApex.Utility

Partial Public Class LLRPControl
    Inherits ThreadManager

#Region "Types"
    ''' <summary>
    ''' Command and notification ids carried by CtrlEvent through mCommandQueue; HandleCtrlEvent
    ''' acts only on InventoryStart, InventoryStop, ReadTagStart and ReadTagStop, and any other id
    ''' passes through it without effect.
    ''' </summary>
    Public Enum CtrlEventId
        ReadTag
        CancelReadTag
        TagRead
        ReadTagStart
        ReadTagStop

        TagsRead

        InventoryStart
        InventoryStop

        ReaderFault
        ProcessTimeout

        GetReaderStatus

    End Enum

    ''' <summary>
    ''' States reported through StatusChange; ThreadMain and the handlers move between Initializing,
    ''' Idle, Inventory, Faulted and Stopped.
    ''' </summary>
    Public Enum CtrlState
        Idle
        Initializing
        ReadingTag
        FinishRecodingTag
        RecodingTag
        KillingTag
        WritingTag
        RewritingTag
        Inventory
        GetReaderStatus

        Stopped             'V.2.4
        Faulted
    End Enum

    Public Delegate Sub ConnectionStatusChangedDelegate(IsConnected As Boolean)
    Public Delegate Sub StatusChangeDelegate(sender As Object, Status As CtrlState)
    ''' <summary>
    ''' TagObserved handlers run on the control thread inside HandleProductTags, so a slow handler
    ''' delays the next queued command and tag batch.
    ''' </summary>
    Public Delegate Sub TagObservedDelegate(sender As Object, TagObs As TagObservation)

    ''' <summary>
    ''' One queued unit of work: the id selects the branch in HandleCtrlEvent and Data carries an
    ''' optional payload, such as the InventoryRequest built by StartInventory.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(EventId As CtrlEventId, Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        'V.2.6
        Public Overrides Function ToString() As String
            ' With a payload the text is the id name, ": " and the payload's text; without one it
            ' is just the id name, for example "ReadTagStop".
            Dim Ret As String = EventId.ToString()
            If (Data IsNot Nothing) Then
                Ret &= ": " & Data.ToString()
            End If

            Return Ret
        End Function
    End Class


    ''' <summary>
    ''' Requested per-antenna settings in dBm, kept in mAntennaConfig; they are not checked here and
    ''' are snapped to the reader's table entries only when BuildAntennaConfiguration runs.
    ''' </summary>
    Public Class AntennaConfig
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer
        Public Sub New(TxPower_dBm As Double, RxSens_dBm As Integer)
            Me.TxPower_dBm = TxPower_dBm
            Me.RxSensitivity_dBm = RxSens_dBm
        End Sub
    End Class

    ''' <summary>
    ''' Snapshot returned by GetAntennaStatus: Available comes from AntennaControl.IsValid and
    ''' Active from AntennaControl.IsEnabled.
    ''' </summary>
    Public Class AntennaStatus       'V.1.4
        Public Available As Boolean 'Is the antenna port available
        Public Active As Boolean    'Is the antenna port ONLINE
        Public TxPower_dBm As Double

        Public Sub New(Available As Boolean, Active As Boolean, TxPower_dBm As Double)
            Me.Available = Available
            Me.Active = Active
            Me.TxPower_dBm = TxPower_dBm
        End Sub
        Public Sub New(AntennaStatus As AntennaStatus)
            Me.Available = AntennaStatus.Available
            Me.Active = AntennaStatus.Active
            Me.TxPower_dBm = AntennaStatus.TxPower_dBm
        End Sub

        ''' <summary>
        ''' Goes through the copy constructor, so changing the clone leaves this instance as it was.
        ''' </summary>
        Public Function Clone() As AntennaStatus
            Return New AntennaStatus(Me)
        End Function
    End Class

    ''' <summary>
    ''' One tag sighting, built in ThreadMain from a TagReportData: the tag encoding, antenna id,
    ''' peak RSSI and the optional serialized TID words.
    ''' </summary>
    Public Class TagActivity
        Public EPCTag As EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As List(Of UInt16)

        Public Sub New(Tag As EPCEncoding, Ant As Integer, RSSI As SByte)
            EPCTag = Tag
            Antenna = Ant
            Me.RSSI = RSSI
        End Sub
        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte)
            Me.New(Tag.Tag, Ant, RSSI)
        End Sub
        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As List(Of UInt16))
            Me.New(Tag, Ant, RSSI)
            ' The TID words are copied into a new list so later changes to the caller's list don't
            ' reach this sighting; a Nothing list leaves SerializedTID Nothing.
            If (SerializedTID IsNot Nothing) Then
                Me.SerializedTID = New List(Of UInt16)
                Me.SerializedTID.AddRange(SerializedTID)
            End If
        End Sub

        'V.1.6
        Public Function Omega128Tag() As OMEGA128
            ' Gives Nothing when the encoding is not an OMEGA128.
            Return TryCast(EPCTag, OMEGA128)
        End Function

        'V.1.6
        Public Function SerializedTIDAsBytes() As Byte()
            ' Flattens the TID words into bytes through ByteWriter; HandleProductTags uses this
            ' byte form as the tag's key and OnTagRead puts it in the observation.
            Dim NewBW As New ByteWriter()
            NewBW.AddRange(Me.SerializedTID)
            Return NewBW.ToByteArray()
        End Function

        'V.2.4
        Public ReadOnly Property SerializedTIDString As String
            Get
                ' A Nothing list and an empty list both give Nothing, so callers can't tell them
                ' apart through this property.
                If (Me.SerializedTID Is Nothing OrElse Me.SerializedTID.Count = 0) Then
                    Return Nothing
                End If

                Return ArrayEx.AsString(Me.SerializedTID.ToArray(), "0x", "")
            End Get
        End Property

        'V.2.4
        Public Overrides Function ToString() As String
            Dim Ret As String = ""
            ' Any exception while formatting falls back to the same placeholder as a missing
            ' encoding, so logging a sighting does not throw from here.
            Try
                If (EPCTag IsNot Nothing) Then
                    Ret = String.Format("EPC:{0} Ant:{1} RSSI:{2}", Me.EPCTag, Antenna, RSSI)

                    If (Me.SerializedTID IsNot Nothing) Then
                        Ret = String.Concat(Ret, " [TID:", ArrayEx.AsString(Me.SerializedTID.ToArray(), "0x", ""), "]")
                    End If
                Else
                    Ret = "TagActivity: < null >"
                End If
            Catch ex As Exception
                Ret = "TagActivity: < null >"
            End Try

            Return Ret
        End Function
    End Class

    ''' <summary>
    ''' Filled by GetRegulatoryCapabilities from GeneralDeviceCapabilities and the Impinj custom
    ''' parameter; DetailedVersion stays Nothing when no matching custom parameter arrives.
    ''' </summary>
    Public Class ReaderCapabilities
        Public MaxSupportedAntennas As Integer
        Public DeviceManufacturer As UInt32
        Public ModelName As UInt32
        Public FirmwareVersion As String
        Public DetailedVersion As ImpinjDetailedVersion
    End Class

    ''' <summary>
    ''' Per-antenna read state: the power chosen from the reader's table, an optional AccessSpec and
    ''' a manual-reset event that marks whether a ReadTagRequest is pending.
    ''' </summary>
    Public Class AntennaControl
        Protected mAntennaId As Integer
        Protected mTxPowerIndex As Integer
        Protected mTxPower_dBm As Double
        Protected mAccessSpec As AccessSpec
        Protected mEnabledEvent As ManualResetEvent
        Protected mReadTagRequest As ReadTagRequest
        Protected mStartReadTime As Date         'V.1.3
        Protected mTotalElapsedTimes As Double = 0.0    'V.1.3
        Protected mNumReads As Integer = 0

        Public Sub New(AntennaId As Integer, TxPowerIndex As Integer, TxPower_dBm As Double)
            Me.mAntennaId = AntennaId
            Me.mTxPowerIndex = TxPowerIndex
            Me.mTxPower_dBm = TxPower_dBm
            Me.mAccessSpec = Nothing
            Me.mEnabledEvent = New ManualResetEvent(False)
            Me.mReadTagRequest = Nothing
        End Sub

        Public ReadOnly Property AntennaId As Integer
            Get
                Return mAntennaId
            End Get
        End Property
        Public ReadOnly Property TxPowerIndex As Integer
            Get
                Return mTxPowerIndex
            End Get
        End Property
        Public ReadOnly Property TxPower_dBm As Double
            Get
                Return mTxPower_dBm
            End Get
        End Property
        ''' <summary>
        ''' An antenna counts as valid only once an AccessSpec has been assigned; GetAntennaStatus
        ''' reports this as Available.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return (Me.AccessSpec IsNot Nothing)
            End Get
        End Property
        Public Property AccessSpec As AccessSpec
            Get
                Return mAccessSpec
            End Get
            Set(value As AccessSpec)
                mAccessSpec = value
            End Set
        End Property
        Public ReadOnly Property IsEnabled As Boolean
            Get
                ' WaitOne(0) tests the event without blocking, so this reads the current enabled
                ' state from any thread.
                Return mEnabledEvent.WaitOne(0)
            End Get
        End Property
        ''' <summary>
        ''' The request and start time are stored before the event is set; SetTagData depends on
        ''' mReadTagRequest being present whenever the event is set.
        ''' </summary>
        Public Sub Enable(ReadTagReq As ReadTagRequest)
            mReadTagRequest = ReadTagReq
            mStartReadTime = Date.UtcNow()       'V.1.3
            mEnabledEvent.Set()
        End Sub
        Public Sub Disable()
            mEnabledEvent.Reset()
        End Sub
        ''' <summary>
        ''' Completes the pending request at most once per Enable: the event is reset first, so a
        ''' later call while disabled adds nothing. The data enters the request's list before
        ''' SetComplete, so waiters wake with it already there.
        ''' </summary>
        Public Sub SetTagData(TagData As EPCMemory)
            If (Me.IsEnabled) Then
                Me.Disable()
                mReadTagRequest.TagDataList.Add(TagData)
                mReadTagRequest.SetComplete()
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Maps each receive sensitivity the reader reports (key, in dB above ABSOLUTE_SENSITIVITY) to
    ''' the reader's table index (value); keys stay sorted ascending, which the nearest-value
    ''' searches depend on.
    ''' </summary>
    Protected Class RxSensitivityList
        Protected mRxSensitivityAndIndex As New SortedList(Of UInt16, UInt16)
        ''' <summary>
        ''' Offset between stored values and dBm: a stored 10 means -80 + 10 = -70 dBm.
        ''' </summary>
        Protected Const ABSOLUTE_SENSITIVITY As Integer = -80

        Public ReadOnly Property Count As Integer
            Get
                Return mRxSensitivityAndIndex.Count
            End Get
        End Property

        ''' <summary>
        ''' Reverse lookup from table index to sensitivity by a linear scan of the values; an absent
        ''' index gives UInt16.MaxValue.
        ''' </summary>
        Default Public ReadOnly Property RxSensitivity(Index As UInt16) As UInt16
            Get
                Dim RxSens As UInt16

                If (mRxSensitivityAndIndex.ContainsValue(Index)) Then
                    RxSens = mRxSensitivityAndIndex.Keys(mRxSensitivityAndIndex.IndexOfValue(Index))
                Else
                    RxSens = UInt16.MaxValue
                End If

                Return RxSens
            End Get
        End Property

        ''' <summary>
        ''' Adds -80 to the stored value; for an unknown index this adds UInt16.MaxValue, so the
        ''' index should be known to exist first.
        ''' </summary>
        Public ReadOnly Property RxSensitivity_dBm(Index As UInt16) As Integer
            Get
                Return ABSOLUTE_SENSITIVITY + Me.RxSensitivity(Index)
            End Get
        End Property
        ''' <summary>
        ''' Converts dBm to the stored scale, snaps it and converts back: with keys 0, 10 and 20,
        ''' -66 dBm becomes 14, the nearest key is 10, and the result is -70 dBm. Values below -80
        ''' dBm fall outside the UInt16 range of the lookup.
        ''' </summary>
        Public Function FindClosestRxSensitivity(LookupRxSensitivity_dBm As Integer) As Integer
            Dim LookupDb As UInt16 = LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY
            Dim RxSensitivityDb As UInt16 = Me.FindClosestRxSensitivity(LookupDb)
            Return ABSOLUTE_SENSITIVITY + RxSensitivityDb
        End Function
        ''' <summary>
        ''' Walks the keys upward to the first one above the lookup, then takes the lower neighbour
        ''' only if it is strictly closer, so ties go to the higher key: with keys 0, 10 and 20 a
        ''' lookup of 14 gives 10 and 15 gives 20. A lookup below the lowest key gives the lowest,
        ''' one at or above the highest gives the highest, and an empty list gives UInt16.MaxValue.
        ''' </summary>
        Public Function FindClosestRxSensitivity(LookupRxSensitivity As UInt16) As UInt16
            Dim Ret As UInt16
            If (Me.Count <= 0) Then
                Ret = UInt16.MaxValue
            Else
                Dim LastRxSens As UInt16 = 0

                For Each RxSensitivity As UInt16 In mRxSensitivityAndIndex.Keys
                    If (RxSensitivity > LookupRxSensitivity) Then
                        ' Below the lowest key there is no lower entry to take.
                        If ((RxSensitivity > mRxSensitivityAndIndex.Keys(0)) AndAlso ((LookupRxSensitivity - LastRxSens) < (RxSensitivity - LookupRxSensitivity))) Then
                            Ret = LastRxSens
                        Else
                            Ret = RxSensitivity
                        End If
                        Return Ret
                    Else
                        LastRxSens = RxSensitivity
                    End If
                Next

                ' The loop found no larger key, so the lookup is at or above the highest key and
                ' that key is the answer.
                Ret = LastRxSens
            End If
            Return Ret
        End Function
        ''' <summary>
        ''' The index output comes from the UInt16 overload below and shares its edge cases.
        ''' </summary>
        Public Sub FindClosestRxSensitivity(LookupRxSensitivity_dBm As Integer, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity_dBm As Integer)
            Dim LookupDb As UInt16 = LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY
            Dim RxSensitivityDb As UInt16 = UInt16.MaxValue
            Me.FindClosestRxSensitivity(LookupDb, RxSensitivityIndex, RxSensitivityDb)
            RxSensitivity_dBm = Me.RxSensitivity_dBm(RxSensitivityDb)
        End Sub
        ''' <summary>
        ''' Same nearest-key rule as the function form, also giving the chosen key's table index.
        ''' The outputs start as -1 and UInt16.MaxValue and keep those values when the list is empty
        ''' or no key lies above the lookup, including a lookup equal to the highest key.
        ''' </summary>
        Public Sub FindClosestRxSensitivity(LookupRxSensitivity As UInt16, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity As UInt16)
            RxSensitivityIndex = -1
            RxSensitivity = UInt16.MaxValue
            If (Me.Count > 0) Then
                ' These start at MaxValue but are only read after a key above the lowest has been
                ' reached, by which time the loop has set them.
                Dim LastIndex As UInt16 = UInt16.MaxValue
                Dim LastRxSens As UInt16 = UInt16.MaxValue

                For Each Enumerator As KeyValuePair(Of UInt16, UInt16) In mRxSensitivityAndIndex
                    Dim Index As UInt16 = Enumerator.Value
                    Dim RxSens As UInt16 = Enumerator.Key

                    If (RxSens > LookupRxSensitivity) Then
                        ' Below the lowest key there is no lower entry to take.
                        If ((RxSens > mRxSensitivityAndIndex.Keys(0)) AndAlso ((LookupRxSensitivity - LastRxSens) < (RxSens - LookupRxSensitivity))) Then
                            RxSensitivityIndex = LastIndex
                            RxSensitivity = LastRxSens
                        Else
                            RxSensitivityIndex = Index
                            RxSensitivity = RxSens
                        End If
                        Exit Sub
                    Else
                        LastIndex = Index
                        LastRxSens = RxSens
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Snaps a dBm value to the nearest table entry and returns that entry's index; an empty
        ''' list gives UInt16.MaxValue because the snapped MaxValue is not a key.
        ''' </summary>
        Public Function GetRxSensitivityIndex(RxSensitivity_dBm As Integer) As UInt16
            Return Me.GetRxSensitivityIndex(Me.FindClosestRxSensitivity(CUShort(RxSensitivity_dBm - ABSOLUTE_SENSITIVITY)))
        End Function
        ''' <summary>
        ''' Exact-key lookup only; a value not in the table gives UInt16.MaxValue, so callers snap
        ''' it first.
        ''' </summary>
        Public Function GetRxSensitivityIndex(RxSensitivity As UInt16) As UInt16
            Dim Ret As UInt16
            If (mRxSensitivityAndIndex.ContainsKey(RxSensitivity)) Then
                Ret = mRxSensitivityAndIndex(RxSensitivity)
            Else
                Ret = UInt16.MaxValue
            End If
            Return Ret
        End Function
        ''' <summary>
        ''' Keyed by sensitivity, so a second entry with the same value replaces the index of the
        ''' first.
        ''' </summary>
        Public Sub Add(Index As UInt16, RxSensitivity As UInt16)
            mRxSensitivityAndIndex(RxSensitivity) = Index
        End Sub
        Public Sub Clear()
            mRxSensitivityAndIndex.Clear()
        End Sub
        Public Sub DebugPrint()
            For Each Index As UInt16 In mRxSensitivityAndIndex.Keys
                Dim RxSens As UInt16 = mRxSensitivityAndIndex(Index)
                Dim RxSens_dBm As Integer = Me.RxSensitivity_dBm(Index)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Same layout as RxSensitivityList for transmit power: keys are power in hundredths of a dBm,
    ''' values the reader's table index, sorted ascending.
    ''' </summary>
    Protected Class TxPowerList
        Protected mTxPowerAndIndex As New SortedList(Of UInt16, UInt16)

        Public ReadOnly Property Count As Integer
            Get
                Return mTxPowerAndIndex.Count
            End Get
        End Property

        ''' <summary>
        ''' Reverse lookup from index to power by a linear scan of the values; UInt16.MaxValue when
        ''' absent.
        ''' </summary>
        Default Public ReadOnly Property TxPower(Index As UInt16) As UInt16
            Get
                Dim Ret As UInt16

                If (mTxPowerAndIndex.ContainsValue(Index)) Then
                    Ret = mTxPowerAndIndex.Keys(mTxPowerAndIndex.IndexOfValue(Index))
                Else
                    Ret = UInt16.MaxValue
                End If

                Return Ret
            End Get
        End Property
        ''' <summary>
        ''' Hundredths to dBm: a stored 2900 is 29.0 dBm.
        ''' </summary>
        Public ReadOnly Property TxPower_dBm(Index As UInt16) As Double
            Get
                Return Me.TxPower(Index) / 100.0
            End Get
        End Property
        ''' <summary>
        ''' Rounds to hundredths before snapping: 29.004 dBm becomes 2900. With keys 2875 and 2925
        ''' that lookup lies 25 from each, the tie goes to the higher key, and the result is 29.25
        ''' dBm. Negative powers fall outside the UInt16 range of the lookup.
        ''' </summary>
        Public Function FindClosestTxPower(LookupTxPower_dBm As Double) As Double
            Dim LookupDb As UInt16 = CUShort(Math.Round(LookupTxPower_dBm * 100, 0))
            Dim TxPowerDb As UInt16 = Me.FindClosestTxPower(LookupDb)
            Return TxPowerDb / 100.0
        End Function
        ''' <summary>
        ''' Same nearest-key walk as the sensitivity list: a strictly closer lower neighbour wins,
        ''' ties go up, a lookup below the lowest gives the lowest, one at or above the highest
        ''' gives the highest, and an empty list gives UInt16.MaxValue.
        ''' </summary>
        Public Function FindClosestTxPower(LookupTxPower As UInt16) As UInt16
            Dim Ret As UInt16
            If (Me.Count <= 0) Then
                Ret = UInt16.MaxValue
            Else
                Dim LastTxPower As UInt16 = 0

                For Each TxPower As UInt16 In mTxPowerAndIndex.Keys
                    If (TxPower > LookupTxPower) Then
                        ' Below the lowest key there is no lower entry to take.
                        If ((TxPower > mTxPowerAndIndex.Keys(0)) AndAlso ((LookupTxPower - LastTxPower) < (TxPower - LookupTxPower))) Then
                            Ret = LastTxPower
                        Else
                            Ret = TxPower
                        End If
                        Return Ret
                    Else
                        LastTxPower = TxPower
                    End If
                Next

                Ret = LastTxPower
            End If
            Return Ret
        End Function
        ''' <summary>
        ''' The outputs come from the UInt16 overload; when that finds nothing, TxPower_dBm becomes
        ''' 65535 / 100 = 655.35.
        ''' </summary>
        Public Sub FindClosestTxPower(LookupTxPower_dBm As Double, ByRef TxPowerIndex As Integer, ByRef TxPower_dBm As Double)
            Dim LookupDb As UInt16 = CUShort(Math.Round(LookupTxPower_dBm * 100, 0))
            Dim TxPowerDb As UInt16 = UInt16.MaxValue
            Me.FindClosestTxPower(LookupDb, TxPowerIndex, TxPowerDb)
            TxPower_dBm = TxPowerDb / 100.0
        End Sub
        ''' <summary>
        ''' The outputs start at -1 and UInt16.MaxValue and stay there on an empty list or when no
        ''' key lies above the lookup.
        ''' </summary>
        Public Sub FindClosestTxPower(LookupTxPower As UInt16, ByRef TxPowerIndex As Integer, ByRef TxPower As UInt16)
            TxPowerIndex = -1
            TxPower = UInt16.MaxValue
            If (Me.Count > 0) Then
                Dim LastIndex As UInt16 = UInt16.MaxValue
                Dim LastTxPower As UInt16 = UInt16.MaxValue

                For Each Enumerator As KeyValuePair(Of UInt16, UInt16) In mTxPowerAndIndex
                    Dim Index As UInt16 = Enumerator.Value
                    Dim PwrValue As UInt16 = Enumerator.Key

                    If (PwrValue > LookupTxPower) Then
                        ' Below the lowest key there is no lower entry to take.
                        If ((PwrValue > mTxPowerAndIndex.Keys(0)) AndAlso ((LookupTxPower - LastTxPower) < (PwrValue - LookupTxPower))) Then
                            TxPowerIndex = LastIndex
                            TxPower = LastTxPower
                        Else
                            TxPowerIndex = Index
                            TxPower = PwrValue
                        End If
                        Exit Sub
                    Else
                        LastIndex = Index
                        LastTxPower = PwrValue
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Snaps to the nearest table power, then maps it to its index; GetRegulatoryCapabilities
        ''' and SetReaderConfiguration use this for the default power.
        ''' </summary>
        Public Function GetTxPowerIndex(TxPower_dBm As Double) As UInt16
            Return Me.GetTxPowerIndex(Me.FindClosestTxPower(CUShort(Math.Round(TxPower_dBm * 100, 0))))
        End Function
        Public Function GetTxPowerIndex(TxPower As UInt16) As UInt16
            Dim Ret As UInt16
            If (mTxPowerAndIndex.ContainsKey(TxPower)) Then
                Ret = mTxPowerAndIndex(TxPower)
            Else
                Ret = UInt16.MaxValue
            End If
            Return Ret
        End Function
        ''' <summary>
        ''' Keyed by power, so a repeated power value keeps only the last index added.
        ''' </summary>
        Public Sub Add(Index As UInt16, TxPower As UInt16)
            mTxPowerAndIndex(TxPower) = Index
        End Sub
        Public Sub Clear()
            mTxPowerAndIndex.Clear()
        End Sub
        Public Sub DebugPrint()
            For Each Index As UInt16 In mTxPowerAndIndex.Keys
                Dim PwrValue As UInt16 = mTxPowerAndIndex(Index)
                Dim PwrDbm As Double = Index / 100.0
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Parameters for one tag write; the copy constructor copies each field, so the copy refers to
    ''' the same TagData object as the original.
    ''' </summary>
    Protected Class WriteTagRequest

        Public AntennaId As UInt16
        Public ReWrite As Boolean
        Public TagData As EPCEncoding
        Public Timeout_ms As UInt32

        Public Sub New(AntennaId As UInt16, TagData As EPCEncoding, ReWrite As Boolean, Timeout_ms As UInt32)
            Me.AntennaId = AntennaId
            Me.TagData = TagData
            Me.ReWrite = ReWrite
            Me.Timeout_ms = Timeout_ms
        End Sub

        Public Sub New(NewValue As WriteTagRequest)
            Me.AntennaId = NewValue.AntennaId
            Me.TagData = NewValue.TagData
            Me.ReWrite = NewValue.ReWrite
            Me.Timeout_ms = NewValue.Timeout_ms
        End Sub

    End Class

    ''' <summary>
    ''' Each request gets its own InventoryTagManager, so state from an earlier inventory does not
    ''' carry into a new one.
    ''' </summary>
    Public Class InventoryRequest
        Public TagMgr As InventoryTagManager
        Public TagTimeout_ms As Integer

        Public Sub New(TagTimeout_ms As Integer)
            Me.TagMgr = New InventoryTagManager()
            Me.TagTimeout_ms = TagTimeout_ms
        End Sub
    End Class

    ''' <summary>
    ''' Completion signal for a read: the manual-reset event, once set by SetComplete (see
    ''' AntennaControl.SetTagData), stays set, so IsComplete and every later wait return True.
    ''' </summary>
    Public Class ReadTagRequest
        Public AntennaId As Integer
        Public TagDataList As List(Of EPCMemory)
        Public DurationTime_ms As UInt32 = 0
        Protected mReadCompleteEvent As ManualResetEvent

        Public Sub New(DurationTime_ms As UInt32)
            Me.DurationTime_ms = DurationTime_ms
            Me.TagDataList = New List(Of EPCMemory)
            Me.mReadCompleteEvent = New ManualResetEvent(False)
        End Sub
        Public ReadOnly Property IsComplete As Boolean
            Get
                Return mReadCompleteEvent.WaitOne(0)
            End Get
        End Property
        Public ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mReadCompleteEvent
            End Get
        End Property
        ''' <summary>
        ''' False when the timeout passes before SetComplete.
        ''' </summary>
        Public Function WaitForComplete(Timeout_ms As Integer) As Boolean
            Return Me.mReadCompleteEvent.WaitOne(Timeout_ms)
        End Function
        Public Sub SetComplete()
            mReadCompleteEvent.Set()
        End Sub
    End Class

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised with True after a full InitDevice and with False from every Cleanup, including one
    ''' after a failed initialization that never raised True.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate       'V.1.1
    Public Event TagObserved As TagObservedDelegate
    ''' <summary>
    ''' Raised by SetState only when the state actually changes.
    ''' </summary>
    Public Event StatusChange As StatusChangeDelegate
#End Region

#Region "Constants"
    ''' <summary>
    ''' Fixed id given to every ROSpec built here, so EnableROSpec after AddROSpec refers to it;
    ''' HandleReadTagStart clears the reader's specs first so a new spec can reuse the id.
    ''' </summary>
    Protected Const ROSPEC_ID As UInt32 = 14220
    ''' <summary>
    ''' Timeout for the thread's WaitAny; when it passes with nothing signalled, the connection
    ''' status is checked.
    ''' </summary>
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS 'V.2.6
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    ''' <summary>
    ''' Set once initialization succeeds.
    ''' </summary>
    Protected mWasConnected As Boolean = False      'V.2.4
#End Region

#Region "State"
    Protected Const MAX_ANTENNAS As Integer = 4

    ''' <summary>
    ''' Created by ConnectToLLRPDevice and set to Nothing by Cleanup; IsConnected treats Nothing as
    ''' disconnected, which is what makes ThreadMain reconnect.
    ''' </summary>
    Protected mLLRPComm As LLRPComm
    Protected mIPAddress As String
    Protected mPortName As String
    Protected mBaudRate As Integer

    ''' <summary>
    ''' Replaced by each capability query.
    ''' </summary>
    Protected mRdrCap As New ReaderCapabilities()
    Protected mId As String = Nothing           'V.1.6
    Protected mMfrNameCode As UInt32
    Protected mModelNameCode As UInt32
    Protected mFirmwareVersion As String
    ''' <summary>
    ''' The reader's reported maximum antenna count; zero until GetRegulatoryCapabilities succeeds,
    ''' so IsValidAntennaId rejects every id before then.
    ''' </summary>
    Protected mNumAntennas As Integer

    'V.1.9
    Protected mTxPowerList As New TxPowerList
    Protected mRxSensitivityList As New RxSensitivityList

    Protected mROSpec As ROSpec
    ''' <summary>
    ''' Created with 32 as its size; fed by the public command methods and drained only by
    ''' ThreadMain.
    ''' </summary>
    Protected mCommandQueue As BlockingQueue(Of CtrlEvent)
    ''' <summary>
    ''' Holds whole tag report lists from the report callback until ThreadMain converts them;
    ''' created with 8 as its size.
    ''' </summary>
    Protected mTagEventQueue As BlockingQueue(Of List(Of TagReportData))

    ''' <summary>
    ''' Changed through SetState, which also raises StatusChange.
    ''' </summary>
    Protected mCurrentState As CtrlState = CtrlState.Idle
    ''' <summary>
    ''' Power that every AntennaControl and the reader-wide configuration start from, snapped to the
    ''' nearest table entry.
    ''' </summary>
    Protected mTxPower_dBm As Double = 29.0
    Protected mRxSensitivity_dBm As Integer = 80

#End Region

#Region "Antenna Config"
    ''' <summary>
    ''' Requested settings keyed by antenna id; BuildROSpec turns each entry into an
    ''' AntennaConfiguration and an AISpec antenna id, in ascending id order.
    ''' </summary>
    Protected mAntennaConfig As New SortedList(Of Integer, AntennaConfig)             'V1.0
    ''' <summary>
    ''' Rebuilt on each initialization, one entry per antenna id from 1 to mNumAntennas.
    ''' </summary>
    Protected mAntennaControlList As New SortedList(Of Integer, AntennaControl)
    Protected mHostCtrl As HostControl
    ''' <summary>
    ''' Replaced at every read start, so TID deduplication starts over for each read or inventory.
    ''' </summary>
    Protected mTagMgr As TagManager
    ''' <summary>
    ''' Auto-reset: each Set releases one waiter in StopReadTagWithWait or StopInventoryWithWait and
    ''' clears again; a Set with no waiter stays pending until the next wait.
    ''' </summary>
    Protected mReadTagStopped As New AutoResetEvent(False)
#End Region

#Region "Threading Constants"
    Const ThreadSleep As Integer = 250
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only stores the address and creates the queues; the connection is made later by ThreadMain.
    ''' </summary>
    Public Sub New(IPAddress As String)
        mIPAddress = IPAddress
        mCommandQueue = New BlockingQueue(Of CtrlEvent)(32)     'V.2.2
        mTagEventQueue = New BlockingQueue(Of List(Of TagReportData))(8)
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' A new address takes effect at the next connection attempt, since ConnectToReader reads
    ''' mIPAddress each time.
    ''' </summary>
    Public Property IPAddress As String
        Set(value As String)
            mIPAddress = value
        End Set
        Get
            Return mIPAddress
        End Get
    End Property
    ''' <summary>
    ''' False whenever no LLRPComm exists, such as before the first connection or after Cleanup.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            If (mLLRPComm IsNot Nothing) Then
                IsConnected = mLLRPComm.IsConnected
            Else
                IsConnected = False
            End If
        End Get
    End Property

    Public ReadOnly Property Id As String       'V.1.6
        Get
            Return mId
        End Get
    End Property

    'V.1.5
    Public ReadOnly Property MfrName As String
        Get
            ' Known codes map to names; 0 gives the placeholder and any other code its number as
            ' text.
            Select Case (mMfrNameCode)
                Case (0)
                    Return "< null >"
                Case (LLRPComm.IMPINJ_MFR_NAME_CODE)
                    Return "Impinj"
                Case (LLRPComm.INTELLIGENT_REASONING_SYSTEMS_MFR_NAME_CODE)
                    Return "IRSystems"
                Case Else
                    Return mMfrNameCode.ToString()
            End Select
        End Get
    End Property

    'V.1.5
    Public ReadOnly Property ModelName As String
        Get
            Select Case (mModelNameCode)
                Case (0)
                    Return "< null >"
                Case (LLRPComm.IMPINJ_MODEL_NAME_CODE_E310)
                    Return "Speedway E310"
                Case (LLRPComm.IMPINJ_MODEL_NAME_CODE_R420)
                    Return "Speedway R420"
                Case (LLRPComm.IMPINJ_MODEL_NAME_CODE_R220)
                    Return "Speedway R220"
                Case Else
                    Return mModelNameCode.ToString()
            End Select
        End Get
    End Property

    'V.1.5
    Public ReadOnly Property FirmwareVersion As String
        Get
            If (String.IsNullOrEmpty(mFirmwareVersion)) Then
                Return "< null >"
            Else
                Return mFirmwareVersion
            End If
        End Get
    End Property

    Public ReadOnly Property NumAntennas As Integer     'V.1.2
        Get
            Return mNumAntennas
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String         'V.1.12
        Get
            Return "LLRPControl"
        End Get
    End Property
    Public ReadOnly Property IsIdle As Boolean      'V.1.9
        Get
            Return (mCurrentState = CtrlState.Idle)
        End Get
    End Property

    'V.2.3
    Public ReadOnly Property SerialNumber As String
        Get
            ' Empty until a capability reply has supplied an ImpinjDetailedVersion.
            If (mRdrCap Is Nothing OrElse mRdrCap.DetailedVersion Is Nothing) Then
                Return ""
            End If

            Return mRdrCap.DetailedVersion.SerialNumber
        End Get
    End Property

    'V.2.3
    Public ReadOnly Property ActivationKey As String
        Get
            ' The name, a dash and the serial number; before capabilities are read this is just
            ' "LLRPControl-".
            Return String.Concat(Me.Name, "-", Me.SerialNumber)
        End Get
    End Property

#End Region

#Region "Antenna Config Methods"
    ''' <summary>
    ''' Affects only the next ROSpec build; a running read keeps the antennas it started with.
    ''' </summary>
    Public Sub ClearAntennaConfiguration()
        mAntennaConfig.Clear()
    End Sub
    Public Function IsValidAntennaId(AntennaId As Integer) As Boolean
        ' Valid ids run from 1 to the reader's antenna count.
        Return ((AntennaId >= 1) AndAlso (AntennaId <= mNumAntennas))
    End Function
    ''' <summary>
    ''' Updates an existing entry in place or adds a new one; there is no check against mNumAntennas
    ''' here, and the change is used at the next HandleReadTagStart.
    ''' </summary>
    Public Sub SetAntennaConfiguration(AntennaId As Integer, TxPower_dBm As Double, RxSensitivity_dBm As Integer)  'V.1.9
        If (mAntennaConfig.ContainsKey(AntennaId)) Then
            mAntennaConfig(AntennaId).TxPower_dBm = TxPower_dBm           'V.1.9
            mAntennaConfig(AntennaId).RxSensitivity_dBm = RxSensitivity_dBm   'V.1.9
        Else
            mAntennaConfig(AntennaId) = New AntennaConfig(TxPower_dBm, RxSensitivity_dBm)   'V.1.9
        End If
    End Sub
    Public Function GetAntennaTxPower(AntennaId As Integer) As Double         'V.1.9
        If (mAntennaConfig.ContainsKey(AntennaId)) Then
            Return mAntennaConfig(AntennaId).TxPower_dBm
        Else
            ' -1.0 here and -1 in GetAntennaRxSensitivity mark an antenna with no stored settings.
            Return -1.0
        End If
    End Function
    Public Function GetAntennaRxSensitivity(AntennaId As Integer) As Integer         'V.1.9
        If (mAntennaConfig.ContainsKey(AntennaId)) Then
            Return mAntennaConfig(AntennaId).RxSensitivity_dBm
        Else
            Return -1
        End If
    End Function

    'V.1.4
    Public Function GetAntennaStatus(AntennaId As Integer) As AntennaStatus
        ' Nothing for ids outside the list built at initialization; otherwise a new snapshot, so
        ' later changes do not alter the returned object.
        If (Not mAntennaControlList.ContainsKey(AntennaId)) Then
            Return Nothing
        End If
        Dim AntCtrl As AntennaControl = mAntennaControlList(AntennaId)
        If (AntCtrl Is Nothing) Then
            Return Nothing
        End If

        Return New AntennaStatus(AntCtrl.IsValid, AntCtrl.IsEnabled, AntCtrl.TxPower_dBm)
    End Function

#End Region

#Region "LLRPControl"

#Region "LLRPControl Commands"

    '-------------------------------------------------------------------------------
    '
    '-------------------------------------------------------------------------------
    Public Sub StartReadTag(TimeOut_ms As Integer)
        ' Only queues the request; the thread acts on it when it next drains the command queue, so
        ' the call returns before reading starts.
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    'V.2.4
    Public Sub StopReadTag()
        ' The queued stop carries no data, so HandleCancelReadTagRequest receives Nothing.
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub

    'V.2.4
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        ' True only if the thread handles the stop and signals mReadTagStopped within the timeout;
        ' commands queued earlier run first because the queue is drained in order.
        Dim Ret As Boolean = False
        Me.StopReadTag()

        If (mReadTagStopped.WaitOne(Timeout_ms, False)) Then
            Ret = True
        Else
            Logger.LogWarning("<LLRPComm> Failed to terminate read")
        End If

        Return Ret
    End Function

    Public Sub StartInventory(TagTimeout_ms As Integer)
        ' The request travels as the event's data and holds the given tag timeout.
        Dim InventoryReq As InventoryRequest = New InventoryRequest(TagTimeout_ms)

        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.InventoryStart, InventoryReq))
    End Sub

    'V.2.4
    Public Function StopInventoryWithWait(Timeout_ms As Integer) As Boolean
        ' InventoryStop goes through HandleReadTagStop, which resets the reader and signals
        ' mReadTagStopped for this wait.
        Dim Ret As Boolean = False
        Me.StopInventory()

        If (mReadTagStopped.WaitOne(Timeout_ms, False)) Then
            Ret = True
        Else
            Logger.LogWarning("<LLRPComm> Failed to terminate the inventory")
        End If

        Return Ret
    End Function

    Public Sub StopInventory()
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.InventoryStop))
    End Sub

#End Region

#Region "LLRPControl Thread"

    ''' <summary>
    ''' Each pass either notes an abort request, reconnects, or does one round of work: handle all
    ''' queued commands, convert up to nine tag batches, then wait for new work or the wake-up
    ''' timeout. Exceptions are logged and set Faulted without ending the loop; only an abort
    ''' request ends it.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        ' Order matters: WaitAny returns the lowest signalled index, so an abort request wins over
        ' pending commands and tags.
        Dim WaitHandles() As WaitHandle = New WaitHandle(2) {}
        WaitHandles(0) = Me.AbortRequestEvent
        WaitHandles(1) = mCommandQueue.EventDataAvailable
        WaitHandles(2) = mTagEventQueue.EventDataAvailable

        Dim ThreadAbortRequested As Boolean = False
        Dim Idx As Integer = 0
        Dim WakeCtr As Integer = 0

        Do
            Try
                If (Me.AbortRequestEvent.WaitOne(0, False)) Then
                    ThreadAbortRequested = True

                ElseIf (Not Me.IsConnected) Then
                    ' ConnectToReader sleeps two seconds after a failed attempt, which paces the
                    ' retries of this loop.
                    Me.ConnectToReader()

                Else
                    'Handle all of the Command events
                    WakeCtr = 0
                    ' Every queued command is handled before any tag batch in the same pass.
                    Do While (Not mCommandQueue.IsEmpty)
                        Me.HandleCtrlEvent(mCommandQueue.Dequeue())
                    Loop

                    'Handle any received tag reports
                    Do While ((Not mTagEventQueue.IsEmpty) AndAlso (WakeCtr <= 8))
                        ' Each TagReportData becomes the TagActivity that HandleProductTags takes.
                        Me.HandleProductTags(mTagEventQueue.Dequeue().ConvertAll(
                            Function(TRD) New TagActivity(New EPCMemory(New EPCEncoding(TRD.EPC)), TRD.AntennaID, TRD.PeakRSSI, TRD.SerializedTID)))
                        ' WakeCtr counts batches in this pass and goes from 0 to 9, so at most
                        ' nine batches are converted before the thread waits; any left over are
                        ' taken on the next pass.
                        WakeCtr += 1
                    Loop

                    ' The signalled index only ends the wait; cases 0 to 2 need no action because
                    ' the next pass checks the abort request and drains both queues.
                    Idx = WaitHandle.WaitAny(WaitHandles, mWakeupInterval, False)
                    Select Case (Idx)
                        Case (0), (1), (2)

                        ' Timeout with nothing to do: ask the communication layer whether the link
                        ' still stands; Cleanup sets mLLRPComm to Nothing, so the next pass
                        ' reconnects.
                        Case (WaitHandle.WaitTimeout)
                            Dim IP As UInt16
                            Dim Port As UInt16
                            If (Not mLLRPComm.GetConnectionStatus(IP, Port)) Then
                                'We have lost connection to the reader....Why?
                                Me.SetState(CtrlState.Faulted)
                                Me.Cleanup()
                            End If
                    End Select
                End If

            Catch ex As Exception
                'Ok, something catastrophic happen
                Me.SetState(CtrlState.Faulted)
                ' The state stays Faulted until a later step sets another one, such as a reconnect
                ' reaching Idle.
                Logger.LogError("<LLRPComm> LLRPControl: Unhandled exception <{0}>", ex)
            End Try
        Loop Until (ThreadAbortRequested)

        'Must disconnect before exiting thread
        Me.Cleanup()
        ' Stopped is reported after Cleanup, so subscribers see ConnectionStatusChanged(False)
        ' before the final state change.
        Me.SetState(CtrlState.Stopped)     'V.2.4
    End Sub

    ''' <summary>
    ''' InventoryStart reports Inventory before starting and InventoryStop returns to Idle after
    ''' stopping; the read-tag pair leaves the state unchanged, and other ids are dropped.
    ''' </summary>
    Private Sub HandleCtrlEvent(CtrlEvent As CtrlEvent)
        Select Case (CtrlEvent.EventId)
            Case (CtrlEventId.InventoryStart)
                Me.SetState(CtrlState.Inventory)
                Me.HandleReadTagStart()

            Case (CtrlEventId.InventoryStop)
                Me.HandleReadTagStop()
                Me.SetState(CtrlState.Idle)

            Case (CtrlEventId.ReadTagStart)
                Me.HandleReadTagStart()

            Case (CtrlEventId.ReadTagStop)
                Me.HandleCancelReadTagRequest(CtrlEvent.Data)

        End Select
    End Sub

    'V.2.4
    Protected Sub SetState(NewState As CtrlState)
        ' The new value is stored after the event is raised, so a handler reading IsIdle during
        ' StatusChange still sees the old state.
        If (mCurrentState <> NewState) Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

    ''' <summary>
    ''' A failed connection reports Faulted and sleeps two seconds on the control thread; a failed
    ''' InitDevice tears the link down instead. Either way the next pass of ThreadMain tries again.
    ''' An empty address never connects.
    ''' </summary>
    Private Sub ConnectToReader()
        Me.SetState(CtrlState.Initializing)

        Dim IsConnected As Boolean = False
        If (Not String.IsNullOrEmpty(mIPAddress)) Then
            IsConnected = Me.ConnectToLLRPDevice(mIPAddress)
        End If

        If (Not IsConnected) Then
            Me.SetState(CtrlState.Faulted)
            Thread.Sleep(2000)
            Exit Sub
        End If

        If (Me.InitDevice()) Then
            mWasConnected = True        'V.2.4
            RaiseEvent ConnectionStatusChanged(True)

            Me.SetState(CtrlState.Idle)
        Else
            Me.Cleanup()
        End If
    End Sub

    ''' <summary>
    ''' Handlers are attached only when a new LLRPComm is created, and Cleanup removes them before
    ''' dropping it, so each instance carries one set; an existing instance is disconnected before
    ''' connecting again.
    ''' </summary>
    Private Function ConnectToLLRPDevice(IPAddress As String) As Boolean
        If (mLLRPComm Is Nothing) Then
            mLLRPComm = New LLRPComm()
            AddHandler mLLRPComm.OnROAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            'Disconnect from device
            mLLRPComm.Disconnect()
        End If

        'Connect to the device
        Return mLLRPComm.Connect(IPAddress)
    End Function

    ''' <summary>
    ''' Handlers are removed first so no report is queued during teardown; the close-connection
    ''' message goes out before the transport is closed, while the link is still open.
    ''' </summary>
    Private Sub Cleanup()
        'Warn the world and disconnect from reader
        RaiseEvent ConnectionStatusChanged(False)

        If (mLLRPComm IsNot Nothing) Then
            RemoveHandler mLLRPComm.OnROAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive

            If (mLLRPComm.IsConnected) Then
                'Close the connection w/ Connection Close Message
                Me.Disconnect()
                mLLRPComm.Disconnect()
            End If
            mLLRPComm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Steps run in order and stop at the first failure. Antenna state is cleared up front so a
    ''' failed run leaves no antennas from an earlier connection. Capabilities come before
    ''' SetReaderConfiguration, which looks up power indices in the tables they fill.
    ''' </summary>
    Protected Function InitDevice() As Boolean
        Dim Success As Boolean = False
        mNumAntennas = 0
        mAntennaControlList.Clear()     'V.1.3
        Success = Me.GetReaderIdentification()
        If (Success) Then
            Success = Me.DeleteAllSpecs()
        End If
        If (Success) Then
            Success = Me.EnableImpinjExtensions()
        End If
        If (Success) Then
            Success = Me.GetRegulatoryCapabilities()
        End If
        If (Success) Then
            ' A reader reporting antennas but no power table fails here, since every power lookup
            ' would give UInt16.MaxValue; a reader with zero antennas passes.
            Success = ((mNumAntennas <= 0) OrElse (mTxPowerList.Count > 0))
        End If
        If (Success) Then
            Success = Me.SetReaderConfiguration()
        End If
        If (Success) Then
            Success = Me.ResetDevice()
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Clears the reader's operation list, then deletes all specs, the second only if the first
    ''' succeeds; used at each read start and stop.
    ''' </summary>
    Protected Function ResetDevice() As Boolean
        Dim Success As Boolean = mLLRPComm.ClearOpList()

        If (Success) Then
            Success = mLLRPComm.DeleteAllSpecs(DEFAULT_WAKEUP_INTERVAL_MS)
        End If

        Return Success
    End Function

    ''' <summary>
    ''' True only for an IMPINJ_ENABLE_EXTENSIONS_RESPONSE with M_Success; a reply of another type
    ''' gives False without a log entry.
    ''' </summary>
    Protected Function EnableImpinjExtensions() As Boolean
        Dim Req As New IMPINJ_ENABLE_EXTENSIONS(1)
        Dim Res As Message = Nothing
        Dim Err As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(Req, Res, Err)
        Dim Ret As Boolean = False
        If (Res IsNot Nothing) Then
            Dim AckRes As IMPINJ_ENABLE_EXTENSIONS_RESPONSE = TryCast(Res, IMPINJ_ENABLE_EXTENSIONS_RESPONSE)
            If (AckRes IsNot Nothing) Then
                If (AckRes.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                    Ret = True
                Else
                    Logger.LogError("<LLRPComm> LLRPControl: Failed to enable Impinj Extensions - Status:{0}", AckRes.LLRPStatus)
                End If
            End If
        ElseIf (Err IsNot Nothing) Then
            Logger.LogError("<LLRPComm> LLRPControl: Error received on enable impinj extensions <Code:{0:D} <{1}> Desc:{2}>",
                             CUShort(Err.LLRPStatus.StatusCode), Err.LLRPStatus.StatusCode.ToString(), Err.LLRPStatus.ErrorDescription)
        Else
            Logger.LogError("<LLRPComm> LLRPControl: No acknowledgement on enable impinj extension")
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Stores the reader id text in mId; a MAC address, an EPC id (prefixed "EPC:") and other id
    ''' types each get their own ArrayEx.AsString formatting. Returns True even when no
    ''' Identification parameter comes back, leaving mId as it was.
    ''' </summary>
    Protected Function GetReaderIdentification() As Boolean     'V.1.6
        Dim Params As List(Of Parameter) = Nothing

        If (Not mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Identification_, Params, 1, 0, 0)) Then
            Logger.LogError("<LLRPComm> LLRPControl: Failed to get Reader Capabilities")
            Return False
        End If

        For Each Param As Parameter In Params
            Dim TypeNum As UInt16 = Param.ParameterTypeNum
            Select Case (TypeNum)
                Case (ParameterTypeNum.Identification)
                    Dim ID As Identification = CType(Param, Identification)
                    Select Case (ID.IDType)
                        Case (IdentificationType.MACAddress_0)
                            mId = ArrayEx.AsString(ID.ReaderID.ToArray(), "", ":")
                        Case (IdentificationType.EPC_1)
                            mId = String.Format("EPC:{1}", ID.ReaderID.Count * 8, ArrayEx.AsString(ID.ReaderID.ToArray(), "", ""))
                        Case Else
                            mId = ArrayEx.AsString(ID.ReaderID.ToArray())
                    End Select

                Case Else
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Asks the reader for its capabilities: antenna count, manufacturer and model codes, firmware
    ''' version, detailed version, and its transmit power and receive sensitivity tables, whose
    ''' values are kept in the units of TxPowerList and RxSensitivityList. One AntennaControl per
    ''' antenna, at the power SetReaderConfiguration sets.
    ''' </summary>
    Protected Function GetRegulatoryCapabilities() As Boolean
        Dim Res As Message = Nothing
        Dim Err As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(New GET_READER_CAPABILITIES(0), Res, Err)
        Dim CapRes As GET_READER_CAPABILITIES_RESPONSE = TryCast(Res, GET_READER_CAPABILITIES_RESPONSE)
        If (CapRes Is Nothing) Then
            Logger.LogError("<LLRPComm> LLRPControl: No reply on get reader capabilities")
            Return False
        End If

        ' The tables are cleared before filling, so entries from a previous reader do not linger
        ' after a reconnection.
        mRdrCap = New ReaderCapabilities()
        mTxPowerList.Clear()
        mRxSensitivityList.Clear()
        For Each Param As Parameter In CapRes.SubParameters
            Select Case (Param.ParameterTypeNum)
                Case (ParameterTypeNum.GeneralDeviceCapabilities)
                    Dim GDC As GeneralDeviceCapabilities = CType(Param, GeneralDeviceCapabilities)
                    mRdrCap.MaxSupportedAntennas = GDC.MaxNumberOfAntennaSupported
                    mRdrCap.DeviceManufacturer = GDC.DeviceManufacturerName
                    mRdrCap.ModelName = GDC.ModelName
                    mRdrCap.FirmwareVersion = GDC.ReaderFirmwareVersion
                    ' The reader gives sensitivity in dB above -80 dBm, as RxSensitivityList keeps it.
                    For Each Entry As ReceiveSensitivityTableEntry In GDC.ReceiveSensitivityTableEntry
                        mRxSensitivityList.Add(Entry.Index, Entry.ReceiveSensitivityValue)
                    Next

                Case (ParameterTypeNum.RegulatoryCapabilities)
                    ' The reader gives power in hundredths of a dBm, as TxPowerList keeps it.
                    For Each UBC As UHFBandCapabilities In Param.SubParameters.OfType(Of UHFBandCapabilities)()
                        For Each Entry As TransmitPowerLevelTableEntry In UBC.TransmitPowerLevelTableEntry
                            mTxPowerList.Add(Entry.Index, Entry.TransmitPowerValue)
                        Next
                    Next

                Case (ParameterTypeNum.Custom)
                    ' Any Custom parameter lands here; one that is not an ImpinjDetailedVersion
                    ' sets Nothing, and with several the last decides.
                    mRdrCap.DetailedVersion = TryCast(Param, ImpinjDetailedVersion)

                Case Else
            End Select
        Next

        mNumAntennas = mRdrCap.MaxSupportedAntennas
        mMfrNameCode = mRdrCap.DeviceManufacturer
        mModelNameCode = mRdrCap.ModelName
        mFirmwareVersion = mRdrCap.FirmwareVersion
        ' With the default 29.0 dBm and table keys 2875 and 2925, each antenna gets the index of
        ' 2925 and 29.25 dBm, since the tie goes to the higher key.
        For AntennaId As Integer = 1 To mNumAntennas
            mAntennaControlList(AntennaId) = New AntennaControl(AntennaId, mTxPowerList.GetTxPowerIndex(mTxPower_dBm), mTxPowerList.FindClosestTxPower(mTxPower_dBm))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Turns on reader notifications for GPI, GPO, reader exception and ROSpec events, and sends
    ''' one antenna configuration with a Gen2 inventory command in dual-target search mode and the
    ''' power index for mTxPower_dBm. Success needs a SET_READER_CONFIG_RESPONSE with M_Success; an
    ''' error message or no reply is logged and gives False.
    ''' </summary>
    Protected Function SetReaderConfiguration() As Boolean
        Dim NotifySettings As ReaderEventNotificationSpec = New ReaderEventNotificationSpec()
        NotifySettings.EventNotificationState.Add(New EventNotificationState(NotificationEventType.GPI_0_event, True))
        NotifySettings.EventNotificationState.Add(New EventNotificationState(NotificationEventType.GPO_1_event, True))
        NotifySettings.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Reader_Exception_Event_5, True))
        NotifySettings.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ROSpec_Event_2, True))

        Dim TxPowerIndex As UInt16 = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)

        Dim RxSensIndex As UInt16 = mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)

        Dim Antenna As AntennaConfiguration = New AntennaConfiguration(1)
        Antenna.RFReceiver.ReceiverSensitivity = New ReceiverSensitivity(1)
        Antenna.RFTransmitter.TransmitPower = New TransmitPower(1, 1, TxPowerIndex)
        Dim C1G2InvCmd As C1G2InventoryCommand = New C1G2InventoryCommand(True)
        C1G2InvCmd.SubParameters.Add(New C1G2SingulationControl())
        C1G2InvCmd.SubParameters.Add(New C1G2RFControl(0, 0, 1))             'V.1.0
        C1G2InvCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target_3))
        Antenna.AirProtocolInventoryCommandSettings.Add(C1G2InvCmd)
        Dim ReaderConfigReq As SET_READER_CONFIG = New SET_READER_CONFIG(0, True)
        ReaderConfigReq.SubParameters.Add(NotifySettings)
        ReaderConfigReq.SubParameters.Add(Antenna)
        Dim Res As Message = Nothing
        Dim Err As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(ReaderConfigReq, Res, Err)
        Dim Ret As Boolean = False
        If (Res IsNot Nothing) Then
            Dim AckRes As SET_READER_CONFIG_RESPONSE = TryCast(Res, SET_READER_CONFIG_RESPONSE)
            If (AckRes IsNot Nothing) Then
                If (AckRes.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                    Ret = True
                Else
                    Logger.LogError("<LLRPComm> LLRPControl: Failed to set config - Status:{0}", AckRes.LLRPStatus)
                End If
            End If
        ElseIf (Err IsNot Nothing) Then
            Logger.LogError("<LLRPComm> LLRPControl: Error received on set config <Code:{0:D} <{1}> Desc:{2}>",
                             CUShort(Err.LLRPStatus.StatusCode), Err.LLRPStatus.StatusCode.ToString(), Err.LLRPStatus.ErrorDescription)
        Else
            Logger.LogError("<LLRPComm> LLRPControl: No acknowledgement on set config")
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Closes the connection with the close-connection message; False, logged, without an
    ''' acknowledgement.
    ''' </summary>
    Private Function Disconnect() As Boolean
        Dim Res As Message = Nothing
        Dim Err As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(New CLOSE_CONNECTION(0), Res, Err)
        Dim AckRes As CLOSE_CONNECTION_RESPONSE = TryCast(Res, CLOSE_CONNECTION_RESPONSE)
        If ((AckRes Is Nothing) OrElse (AckRes.LLRPStatus.StatusCode <> StatusCode.M_Success)) Then
            Logger.LogError("<LLRPComm> LLRPControl: No acknowledgement on close connection")
            Return False
        End If

        Return True
    End Function

    Protected Function DeleteAllSpecs() As Boolean      'V.1.3
        mLLRPComm.DeleteAccessSpec(0)
        ' Only the ROSpec deletion decides the result; the access spec result is not returned.
        Return mLLRPComm.DeleteAllSpecs(DEFAULT_WAKEUP_INTERVAL_MS)
    End Function

#End Region


#Region "LLRPControl - LLRPComm Event Handlers"
    ''' <summary>
    ''' Only hands the report's tag list to mTagEventQueue, so conversion and TagObserved happen on
    ''' the control thread rather than in this callback; a Nothing report is ignored.
    ''' </summary>
    Protected Sub mLLRPComm_OnROAccessReportReceived(sender As LLRPComm, ROAccessReport As RO_ACCESS_REPORT)
        If (ROAccessReport IsNot Nothing) Then
            mTagEventQueue.Enqueue(ROAccessReport.TagReportData, 5000)
        End If
    End Sub

    Protected Sub mLLRPComm_OnReaderEventNotification(sender As LLRPComm, ReaderEventNtfData As ReaderEventNotificationData)

    End Sub

    Protected Sub mLLRPComm_OnKeepAlive(sender As LLRPComm)
    End Sub
#End Region


#Region "LLRPControl - Utility Functions and Properties"
    ''' <summary>
    ''' Snaps power and sensitivity to table entries, then turns them into indices; a power of 30.0
    ''' dBm with a 3000 key is an exact match and keeps that key's index. Every antenna built for
    ''' one ROSpec receives the same C1G2InventoryCommand object.
    ''' </summary>
    Protected Function BuildAntennaConfiguration(AntennaId As UInt16, TxPower_dBm As Double, RxSensitivity_dBm As Integer, C1G2IC As C1G2InventoryCommand) As AntennaConfiguration
        TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
        RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)
        Dim Antenna As AntennaConfiguration = New AntennaConfiguration(AntennaId)
        Antenna.RFReceiver.ReceiverSensitivity = New ReceiverSensitivity(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm))
        Antenna.RFTransmitter.TransmitPower = New TransmitPower(1, 1, mTxPowerList.GetTxPowerIndex(TxPower_dBm))
        Antenna.AirProtocolInventoryCommandSettings.Add(C1G2IC)

        Return Antenna
    End Function

#End Region

#Region "LLRPControl - Building ROSpecs"

    'Performs a continous read of tags by the antenna
    Protected Function BuildROSpec() As ROSpec
        'Create the ROSpec
        Dim ROBoundarySpec As ROBoundarySpec = New ROBoundarySpec()
        ' Immediate start with Null stop triggers on both levels: once enabled the spec runs until
        ' it is removed from the reader, as ResetDevice does through DeleteAllSpecs.
        ROBoundarySpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        ROBoundarySpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        Dim AISpecStopTrigger As AISpecStopTrigger = New AISpecStopTrigger(AISpecStopTriggerType.Null, 0)               'V.1.0
        Dim C1G2IC As C1G2InventoryCommand = New C1G2InventoryCommand(True)               'V.1.0
        C1G2IC.SubParameters.Add(New C1G2SingulationControl())      'V.1.0
        C1G2IC.SubParameters.Add(New C1G2RFControl(0, 0, 1))             'V.1.0
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target_3))         'V.1.0 SGv1.0

        Dim IPS As InventoryParameterSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        Dim AISpec As AISpec
        Dim TagContentSelector As TagReportContentSelector
        Dim C1G2EPCMemorySelector As C1G2EPCMemorySelector
        Dim ImpinjTagReportContentSelector As ImpinjTagReportContentSelector
        Dim ROReportSpec As ROReportSpec
        ' One AntennaConfiguration per configured antenna; with mAntennaConfig empty the AISpec
        ' lists no antennas.
        For Each Kvp As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            IPS.SubParameters.Add(Me.BuildAntennaConfiguration(Kvp.Key, Kvp.Value.TxPower_dBm, Kvp.Value.RxSensitivity_dBm, C1G2IC))
        Next

        AISpec = New AISpec()         'V.1.0
        For Each AntennaId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(AntennaId)
        Next
        AISpec.SubParameters.Add(AISpecStopTrigger)      'V.1.0
        AISpec.SubParameters.Add(IPS)               'V.1.0

        'Build the Reports
        TagContentSelector = New TagReportContentSelector()
        TagContentSelector.EnableAccessSpecID = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableAntennaID = 1
        TagContentSelector.EnableChannelIndex = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableFirstSeenTimestamp = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableInventoryParameterSpecID = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableLastSeenTimestamp = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnablePeakRSSI = 1
        TagContentSelector.EnableROSpecID = 0          '0 = disabled    A.2.5.2
        TagContentSelector.EnableSpecIndex = 0          '0 = disabled    A.2.5.2
        TagContentSelector.EnableTagSeenCount = 0    '0 = disabled    A.2.5.2
        C1G2EPCMemorySelector = New C1G2EPCMemorySelector(False, False)
        TagContentSelector.SubParameters.Add(C1G2EPCMemorySelector)
        ImpinjTagReportContentSelector = New ImpinjTagReportContentSelector()
        ' Only this form asks for serialized TIDs, which HandleProductTags uses as each tag's key.
        ImpinjTagReportContentSelector.SubParameters.Add(New ImpinjEnableSerializedTID(ImpinjSerializedTIDMode.Enabled))
        ' A report is triggered after each single tag, and also at the end of the AISpec or
        ' ROSpec, so tags reach mTagEventQueue one report at a time.
        ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagContentSelector)
        ROReportSpec.SubParameters.Add(ImpinjTagReportContentSelector)

        ' Built Disabled; it does nothing until EnableROSpec is called with ROSPEC_ID.
        Dim NewSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        NewSpec.SubParameters.Add(ROBoundarySpec)
        NewSpec.SubParameters.Add(AISpec)
        NewSpec.SubParameters.Add(ROReportSpec)

        Return NewSpec
    End Function

    'V.1.3  Performs a read of tags by the antenna for "DurationTime_ms"
    Protected Function BuildROSpec(DurationTime_ms As UInt32) As ROSpec
        'Create the ROSpec
        Dim ROBoundarySpec As ROBoundarySpec = New ROBoundarySpec()
        ROBoundarySpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        ROBoundarySpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        ' Here each AISpec stops after DurationTime_ms while the ROSpec has no stop trigger;
        ' unlike the parameterless form, the report selectors leave out the Impinj serialized TID.
        Dim AISpecStopTrigger As AISpecStopTrigger = New AISpecStopTrigger(AISpecStopTriggerType.Duration, DurationTime_ms)               'V.1.0
        Dim C1G2IC As C1G2InventoryCommand = New C1G2InventoryCommand(True)               'V.1.0
        C1G2IC.SubParameters.Add(New C1G2SingulationControl())      'V.1.0
        C1G2IC.SubParameters.Add(New C1G2RFControl(0, 0, 1))             'V.1.0
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target_3))         'V.1.0 SGv1.0

        Dim IPS As InventoryParameterSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        Dim AISpec As AISpec
        Dim TagContentSelector As TagReportContentSelector
        Dim C1G2EPCMemorySelector As C1G2EPCMemorySelector
        Dim ROReportSpec As ROReportSpec
        For Each Kvp As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            IPS.SubParameters.Add(Me.BuildAntennaConfiguration(Kvp.Key, Kvp.Value.TxPower_dBm, Kvp.Value.RxSensitivity_dBm, C1G2IC))
        Next

        AISpec = New AISpec()         'V.1.0
        For Each AntennaId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(AntennaId)
        Next
        AISpec.SubParameters.Add(AISpecStopTrigger)      'V.1.0
        AISpec.SubParameters.Add(IPS)               'V.1.0

        'Build the Reports
        TagContentSelector = New TagReportContentSelector()
        TagContentSelector.EnableAccessSpecID = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableAntennaID = 1
        TagContentSelector.EnableChannelIndex = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableFirstSeenTimestamp = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableInventoryParameterSpecID = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableLastSeenTimestamp = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnablePeakRSSI = 1
        TagContentSelector.EnableROSpecID = 0          '0 = disabled    A.2.5.2
        TagContentSelector.EnableSpecIndex = 0          '0 = disabled    A.2.5.2
        TagContentSelector.EnableTagSeenCount = 0    '0 = disabled    A.2.5.2
        C1G2EPCMemorySelector = New C1G2EPCMemorySelector(False, False)
        TagContentSelector.SubParameters.Add(C1G2EPCMemorySelector)
        ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagContentSelector)

        Dim NewSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        NewSpec.SubParameters.Add(ROBoundarySpec)
        NewSpec.SubParameters.Add(AISpec)
        NewSpec.SubParameters.Add(ROReportSpec)

        Return NewSpec
    End Function

    'V.1.3 Performs a read of tags by the antenna for "DurationTime_ms"
    Protected Function BuildROSpec(ROSpecDuration_ms As UInt32, AISpecDurationTime_ms As UInt32) As ROSpec        'V.1.0
        'Create the ROSpec
        Dim ROBoundarySpec As ROBoundarySpec = New ROBoundarySpec()
        ROBoundarySpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        ' Both levels are timed here: the ROSpec stops after ROSpecDuration_ms and each AISpec
        ' after AISpecDurationTime_ms; reports again carry no serialized TID.
        ROBoundarySpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, ROSpecDuration_ms)
        Dim AISpecStopTrigger As AISpecStopTrigger = New AISpecStopTrigger(AISpecStopTriggerType.Duration, AISpecDurationTime_ms)               'V.1.0
        Dim C1G2IC As C1G2InventoryCommand = New C1G2InventoryCommand(True)               'V.1.0
        C1G2IC.SubParameters.Add(New C1G2SingulationControl())      'V.1.0
        C1G2IC.SubParameters.Add(New C1G2RFControl(0, 0, 1))             'V.1.0
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target_3))         'V.1.0

        Dim IPS As InventoryParameterSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        Dim AISpec As AISpec
        Dim TagContentSelector As TagReportContentSelector
        Dim C1G2EPCMemorySelector As C1G2EPCMemorySelector
        Dim ROReportSpec As ROReportSpec
        For Each Kvp As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            IPS.SubParameters.Add(Me.BuildAntennaConfiguration(Kvp.Key, Kvp.Value.TxPower_dBm, Kvp.Value.RxSensitivity_dBm, C1G2IC))
        Next

        AISpec = New AISpec()         'V.1.0
        For Each AntennaId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(AntennaId)
        Next
        AISpec.SubParameters.Add(AISpecStopTrigger)      'V.1.0
        AISpec.SubParameters.Add(IPS)               'V.1.0

        'Build the Reports
        TagContentSelector = New TagReportContentSelector()
        TagContentSelector.EnableAccessSpecID = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableAntennaID = 1
        TagContentSelector.EnableChannelIndex = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableFirstSeenTimestamp = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableInventoryParameterSpecID = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnableLastSeenTimestamp = 0      '0 = disabled    A.2.5.2
        TagContentSelector.EnablePeakRSSI = 1
        TagContentSelector.EnableROSpecID = 0          '0 = disabled    A.2.5.2
        TagContentSelector.EnableSpecIndex = 0          '0 = disabled    A.2.5.2
        TagContentSelector.EnableTagSeenCount = 0    '0 = disabled    A.2.5.2
        C1G2EPCMemorySelector = New C1G2EPCMemorySelector(False, False)
        TagContentSelector.SubParameters.Add(C1G2EPCMemorySelector)
        ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_AISpec_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagContentSelector)

        Dim NewSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        NewSpec.SubParameters.Add(ROBoundarySpec)
        NewSpec.SubParameters.Add(AISpec)
        NewSpec.SubParameters.Add(ROReportSpec)

        Return NewSpec
    End Function

#End Region

#Region "LLRPControl - Builing the AccessSpecs"
    ''' <summary>
    ''' Builds a Disabled AccessSpec tied to ROSpecId and one antenna: it targets Gen2 tags through
    ''' an EPC-memory tag spec, performs one C1G2Read on the EPC bank, stops after a single
    ''' operation and reports with each RO report.
    ''' </summary>
    Protected Function BuildReadAccessSpec(AccessSpecId As UInt32, AntennaId As UInt16, ROSpecId As UInt32) As AccessSpec
        'The Stop Trigger
        Dim ASST As AccessSpecStopTrigger = New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1)

        'The Operation
        Dim C1G2TagSpec As C1G2TagSpec = New C1G2TagSpec()
        C1G2TagSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC_Memory, 1, 0, 0, Nothing, 0, Nothing))

        'The Command - A.2.3.1.5 pg102
        Dim AC As AccessCommand = New AccessCommand()
        AC.SubParameters.Add(C1G2TagSpec)
        AC.SubParameters.Add(New C1G2Read(1, 2, C1G2MemoryBank.EPC_Memory, 2, 0))
        Dim ReportSpec As AccessReportSpec = New AccessReportSpec(AccessReportTriggerType.Whenever_ROReport_Is_Generated)

        'Assemble it all
        Dim Rec As AccessSpec = New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)
        Rec.SubParameters.Add(ASST)
        Rec.SubParameters.Add(AC)
        Rec.SubParameters.Add(ReportSpec)

        'Return it all
        Return Rec
    End Function

#End Region

#Region "LLRPControl - Read Tag Handlers"
    ''' <summary>
    ''' Clears the reader first so ROSPEC_ID is free, starts a fresh TagManager, then adds and
    ''' enables a continuous ROSpec built from mAntennaConfig; returns what EnableROSpec reports.
    ''' Both ReadTagStart and InventoryStart come here.
    ''' </summary>
    Protected Function HandleReadTagStart() As Boolean

        'Setup read tag variables
        Me.ResetDevice()
        mTagMgr = New TagManager()
        mROSpec = Me.BuildROSpec()
        mLLRPComm.AddROSpec(mROSpec)
        Return mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
    End Function

    ''' <summary>
    ''' ResetDevice removes the running spec; the stop is signalled whatever the reset returns, so
    ''' waiting callers return either way.
    ''' </summary>
    Protected Function HandleReadTagStop() As Boolean
        'Shutdown tag read
        Me.ResetDevice()

        mReadTagStopped.Set()
        Return True
    End Function

#End Region

#Region "LLRPControl - Tag Event Processing"
    ''' <summary>
    ''' A repeat sighting only updates the stored record; no TagObserved is raised for it.
    ''' </summary>
    Protected Sub HandleTagRecordRead(TagRec As TagRecord, TagAct As TagActivity)
        mTagMgr.UpsertTagRecord(TagRec)
    End Sub

    ''' <summary>
    ''' TagObserved fires before the new record is stored in mTagMgr.
    ''' </summary>
    Protected Sub HandleNewTagRecordRead(TagAct As TagActivity)
        Dim NewTagRec As New TagRecord(TagAct)

        NewTagRec.Status = TagRecord.TagStatus.Read
        Me.OnTagRead(TagAct)

        If (NewTagRec IsNot Nothing) Then
            mTagMgr.UpsertTagRecord(NewTagRec)
        End If
    End Sub

    ''' <summary>
    ''' Keys each sighting by its serialized TID bytes: a TID mTagMgr already holds updates that
    ''' record, an unknown one raises TagObserved and is added. Because mTagMgr is replaced at each
    ''' read start, a tag seen in one read is reported again in the next. Depends on
    ''' HandleReadTagStart having created mTagMgr.
    ''' </summary>
    Protected Sub HandleProductTags(TagList As List(Of TagActivity))
        For Each TagAct As TagActivity In TagList
            If (mTagMgr.HasTagWithTID(TagAct.SerializedTIDAsBytes())) Then
                Me.HandleTagRecordRead(mTagMgr.GetTagRecordByTID(TagAct.SerializedTIDAsBytes()), TagAct)
            Else
                Me.HandleNewTagRecordRead(TagAct)
            End If
        Next
    End Sub

    Protected Sub OnTagRead(TagAct As TagActivity)
        ' The observation carries the current UTC time, the tag's encoding, its TID bytes and
        ' antenna; the activity's RSSI is not passed on.
        Dim TagObs As New TagObservation(Date.UtcNow(), TagAct.EPCTag, 0, TagAct.SerializedTIDAsBytes(), 0, TagAct.Antenna, TagObservation.ObservationType.TagRead)
        Me.OnTagRead(TagObs)
    End Sub

    'V.2.4
    Protected Sub OnTagRead(TagObs As TagObservation)
        RaiseEvent TagObserved(Me, TagObs)
    End Sub
#End Region

#Region "LLRPControl - Read Tag Requests"

    'V.2.4
    Protected Function HandleCancelReadTagRequest(ReadTagReq As LLRPControl.ReadTagRequest) As Boolean
        ' Deletes the specs and access specs without clearing the operation list or changing the
        ' state, then signals mReadTagStopped for StopReadTagWithWait.
        mLLRPComm.DeleteAllSpecs(0)
        mLLRPComm.DeleteAccessSpec(0)
        mReadTagStopped.Set()
        Return True
    End Function
#End Region


#Region "Message Utilities"

    Protected Shared Sub DebugPrintReaderCapabilities(Caps As List(Of Parameter))
        For Each Param As Parameter In Caps
            Dim TypeNum As UInt16 = Param.ParameterTypeNum
            Select Case (TypeNum)
                Case (ParameterTypeNum.GeneralDeviceCapabilities)
                    Dim GDC As GeneralDeviceCapabilities = CType(Param, GeneralDeviceCapabilities)

                Case (ParameterTypeNum.RegulatoryCapabilities)
                    Dim RC As RegulatoryCapabilities = CType(Param, RegulatoryCapabilities)
                    For Each Param2 As Parameter In RC.SubParameters
                        Dim TypeNum2 As UInt16 = Param2.ParameterTypeNum
                        Select Case (TypeNum2)
                            Case (ParameterTypeNum.UHFBandCapabilities)
                                Dim UBC As UHFBandCapabilities = CType(Param2, UHFBandCapabilities)

                            Case Else
                        End Select
                    Next

                Case (ParameterTypeNum.C1G2LLRPCapabilities)
                    Dim C1C2Caps As C1G2LLRPCapabilities = CType(Param, C1G2LLRPCapabilities)

                Case Else
            End Select
        Next
    End Sub

#End Region

#End Region
End Class

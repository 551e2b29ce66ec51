' Stand-in for the maker's library NorthernApex (tag data): an EPC and the memory it was read
' from, the OMEGA128 encoding, and one observation of a tag.

Namespace Global.NorthernApex.RFID.EPCglobal.TDS
    Public Class EPCEncoding
        Protected ReadOnly mData As Byte()

        Public Sub New(EPC As Byte())
            mData = EPC
        End Sub

        ''' <summary>
        ''' Upper-case hex, two digits a byte, no prefix.
        ''' </summary>
        Public ReadOnly Property EPC As String
            Get
                Return BitConverter.ToString(mData).Replace("-", "")
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Me.EPC
        End Function
    End Class

    Public Class EPCMemory
        Public ReadOnly Property Tag As EPCEncoding

        Public Sub New(Tag As EPCEncoding)
            Me.Tag = Tag
        End Sub
    End Class
End Namespace

Namespace Global.NorthernApex.CabineTRACK.Omega
    Public Class OMEGA128
        Inherits RFID.EPCglobal.TDS.EPCEncoding

        Public Sub New(EPC As Byte())
            MyBase.New(EPC)
        End Sub

        ''' <summary>
        ''' A copy with its own bytes.
        ''' </summary>
        Public Sub New(Other As OMEGA128)
            MyBase.New(CType(Other.mData.Clone(), Byte()))
        End Sub
    End Class

    Public Class TagObservation
        Public Enum ObservationType
            TagRead
        End Enum

        Public ReadOnly Property Timestamp As Date
        Public ReadOnly Property Tag As RFID.EPCglobal.TDS.EPCEncoding
        Public Property StationNumber As Integer
        Public ReadOnly Property Antenna As Integer

        ''' <summary>
        ''' Nothing reads the TID, the unnamed count (the caller passes 0) or the type back, so they
        ''' are not kept.
        ''' </summary>
        Public Sub New(Timestamp As Date, Tag As RFID.EPCglobal.TDS.EPCEncoding, StationNumber As Integer, TID As Byte(), Count As Integer, Antenna As Integer, Type As ObservationType)
            Me.Timestamp = Timestamp
            Me.Tag = Tag
            Me.StationNumber = StationNumber
            Me.Antenna = Antenna
        End Sub
    End Class
End Namespace

' Holds the state of one tag read: its read activity, an optional new tag value, first and last
' seen times, a status, an error text and an access spec id. A record counts as live only while
' LastSeen is refreshed, either by Update or by setting LastSeen directly. Reading Status after
' the lifetime window has lapsed replaces the stored status with Expired.
Imports Visibility_Portal.LLRPControl
Imports NorthernApex.CabineTRACK

Public Class TagRecord

    ''' <summary>
    ''' The window is in milliseconds and the test is strictly greater. A record last seen 2600 ms
    ''' ago is expired, but one seen exactly 2500 ms ago is not.
    ''' </summary>
    Private Const MAX_TAG_RECORD_LIFETIME_MS = 2500

    Private mRFIDTag As TagActivity

    Private mNewTag As Omega.OMEGA128

    Private mFirstSeen As Date
    Private mLastSeen As Date

    Private mLastError As String

    Private mStatus As TagStatus = TagStatus.None

    Private mAccessSpecId As UInt32 = 0

    Public Enum TagStatus
        None
        Read
        WriteError
        Expired
        WrongItemNumber
        RecodeLookupFailed
        Success
        Visibility

    End Enum

    Public Sub New(ByVal RFIDTag As TagActivity)
        Me.mRFIDTag = RFIDTag
        Me.mNewTag = Nothing
        Me.mFirstSeen = Date.Now()
        Me.mLastSeen = Date.Now()

        Me.mStatus = TagStatus.None
    End Sub

    Public Sub New(ByVal RFIDTag As TagActivity, ByVal NewTag As Omega.OMEGA128)
        Me.mRFIDTag = RFIDTag
        Me.mNewTag = New Omega.OMEGA128(NewTag)

        Me.mFirstSeen = Date.Now()
        Me.mLastSeen = Date.Now()

        Me.mStatus = TagStatus.None
    End Sub

    ''' <summary>
    ''' Also restarts the expiry window, so each status change keeps the record alive.
    ''' </summary>
    Public Sub Update(ByVal NewStatus As TagStatus)
        Me.mLastSeen = Date.Now() ' reset last seen time to keep object from expiring
        Me.mStatus = NewStatus
    End Sub


    Public ReadOnly Property IsExpired() As Boolean
        Get
            Return Date.Now().Subtract(mLastSeen).TotalMilliseconds > MAX_TAG_RECORD_LIFETIME_MS
        End Get
    End Property

    Public Property Status() As TagStatus
        Get
            ' The getter writes to the field. Once Expired is stored, it stays even if LastSeen is
            ' refreshed later, until Update or the setter assigns another status.
            If Me.IsExpired Then Me.mStatus = TagStatus.Expired

            Return Me.mStatus
        End Get
        Set(value As TagStatus)
            Me.mStatus = value
        End Set
    End Property

    Public ReadOnly Property FirstSeen() As Date
        Get
            Return Me.mFirstSeen
        End Get
    End Property

    ''' <summary>
    ''' Setting this, as UpsertTagRecord does for a repeat EPC, extends the lifetime without
    ''' changing the status.
    ''' </summary>
    Public Property LastSeen() As Date
        Get
            Return Me.mLastSeen
        End Get
        Set(ByVal value As Date)
            Me.mLastSeen = value
        End Set
    End Property

    Public Property LastError() As String
        Get
            Return Me.mLastError
        End Get
        Set(value As String)
            Me.mLastError = value
        End Set
    End Property

    Public ReadOnly Property RFIDTag() As TagActivity
        Get
            Return Me.mRFIDTag
        End Get
    End Property

    Public ReadOnly Property NewTag() As Omega.OMEGA128
        Get
            Return Me.mNewTag
        End Get
    End Property

    Public Property AccessSpecId() As UInt32
        Get
            Return Me.mAccessSpecId
        End Get
        Set(value As UInt32)
            Me.mAccessSpecId = value
        End Set
    End Property

End Class

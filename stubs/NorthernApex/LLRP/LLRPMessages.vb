' Stand-in for the maker's library NorthernApex (LLRP protocol): the LLRP messages that LLRPControl
' sends through LLRPComm.SendMessage and the responses and reports it gets back, as plain classes.

Namespace Global.NorthernApex.RFID.EPCglobal.LLRP
    ''' <summary>
    ''' Only the success code exists here, while LLRP defines many error codes, so a status from
    ''' this stub never reports a failure.
    ''' </summary>
    Public Enum StatusCode As UInt16
        M_Success = 0
    End Enum

    Public Class LLRPStatus
        Public StatusCode As StatusCode = StatusCode.M_Success
        Public ErrorDescription As String = ""
    End Class

    Public Class Message
        Public MessageID As UInt32
        Public SubParameters As New List(Of Parameter)
    End Class

    Public Class ERROR_MESSAGE
        Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class

    Public Class SET_READER_CONFIG
        Inherits Message
        Public ResetToFactoryDefault As Boolean

        Public Sub New(MessageID As UInt32, ResetToFactoryDefault As Boolean)
            Me.MessageID = MessageID
            Me.ResetToFactoryDefault = ResetToFactoryDefault
        End Sub
    End Class

    Public Class SET_READER_CONFIG_RESPONSE
        Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class

    Public Class GET_READER_CAPABILITIES
        Inherits Message

        Public Sub New(MessageID As UInt32)
            Me.MessageID = MessageID
        End Sub
    End Class

    ''' <summary>
    ''' The capabilities are the SubParameters.
    ''' </summary>
    Public Class GET_READER_CAPABILITIES_RESPONSE
        Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class

    Public Class CLOSE_CONNECTION
        Inherits Message

        Public Sub New(MessageID As UInt32)
            Me.MessageID = MessageID
        End Sub
    End Class

    Public Class CLOSE_CONNECTION_RESPONSE
        Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class

    Public Class RO_ACCESS_REPORT
        Inherits Message
        Public TagReportData As New List(Of TagReportData)
    End Class
End Namespace

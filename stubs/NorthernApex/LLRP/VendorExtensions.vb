' Stand-in for the maker's library NorthernApex (LLRP vendor extensions): the extension message,
' the extension parameters and enums that LLRPControl uses, and the detailed version (serial number)
' that the reader reports with its capabilities.
Imports NorthernApex.RFID.EPCglobal.LLRP

Namespace Global.NorthernApex.RFID.Impinj.LLRP
    Public Enum ImpinjInventorySearchType
        Dual_Target_3 = 3
    End Enum
    Public Enum ImpinjSerializedTIDMode
        Enabled = 1
    End Enum

    Public Class IMPINJ_ENABLE_EXTENSIONS
        Inherits Message

        Public Sub New(MessageID As UInt32)
            Me.MessageID = MessageID
        End Sub
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS_RESPONSE
        Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class

    Public Class ImpinjInventorySearchMode
        Inherits Parameter
        Public InventorySearchMode As ImpinjInventorySearchType

        Public Sub New(InventorySearchMode As ImpinjInventorySearchType)
            Me.InventorySearchMode = InventorySearchMode
        End Sub
    End Class

    Public Class ImpinjTagReportContentSelector
        Inherits Parameter
    End Class

    Public Class ImpinjEnableSerializedTID
        Inherits Parameter
        Public SerializedTIDMode As ImpinjSerializedTIDMode

        Public Sub New(SerializedTIDMode As ImpinjSerializedTIDMode)
            Me.SerializedTIDMode = SerializedTIDMode
        End Sub
    End Class

    Public Class ImpinjDetailedVersion
        Inherits Parameter
        Public SerialNumber As String

        Public Sub New(SerialNumber As String)
            MyBase.New(ParameterTypeNum.Custom)
            Me.SerialNumber = SerialNumber
        End Sub
    End Class
End Namespace

Imports System.IO
Imports Westwind.Utilities.Configuration

''' <summary>
''' The program's settings. They are kept as XML in VisibilityPortal.xml in the data folder
''' (App2.BitStringUtil.GetDataFolderPath()); a first start writes the defaults there.
''' The XML type name differs from the base class's, which XmlSerializer needs.
''' </summary>
<System.Xml.Serialization.XmlType("VisibilityPortalSettings")>
Public Class AppConfiguration
    Inherits Westwind.Utilities.Configuration.AppConfiguration

    ''' <summary>
    ''' Not a Const: reading the file copies every field of the class, and a Const can't be set.
    ''' </summary>
    Public Shared ReadOnly Property default_RG900TxPowerdBm As Double = 30.0

    Public Property ReaderAddress As String = "127.0.0.1"
    Public Property RG900_Tx_Power_dBm As Double = default_RG900TxPowerdBm
    Public Property RX_sensitivity_dBm As Integer = -80
    Public Property Enabled_TX_Antennas As String = "1111"
    Public Property ShutdownPassword As String = App.EncryptPassword("portal")
    Public Property Password2 As String = "portal2"
    Public Property HostUserName As String = "portal"
    Public Property HostPassword As String = "core"
    Public Property DetailedLoggingEnabled As Boolean
    Public Property SuppressHubLEDs As Boolean
    Public Property UseNoDRMode As Boolean
    Public Property DeviceName As String = ""
    Public Property ReaderPort As Integer = 5084
    Public Property ReaderTimeout As Double

    Protected Overrides Function OnCreateDefaultProvider(ByVal sectionName As String, ByVal configData As Object) As IConfigurationProvider
        Return New XmlFileConfigurationProvider(Of AppConfiguration)() With {
            .XmlConfigurationFile = Path.Combine(App2.BitStringUtil.GetDataFolderPath(), "VisibilityPortal.xml")}
    End Function
End Class

Imports System.IO

Namespace Global.App2
    Public NotInheritable Class BitStringUtil
        ''' <summary>
        ''' The folder that holds the settings, the log, ProdCount.dat and the Core's record. It is
        ''' created on first use.
        ''' </summary>
        Public Shared Function GetDataFolderPath() As String
            Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VisibilityPortal")
            Directory.CreateDirectory(Folder)
            Return Folder
        End Function

        ''' <summary>
        ''' One bit a character, first character first: "1101" gives True, True, False, True.
        ''' </summary>
        Public Shared Function StringToBits(ByVal Bits As String) As Boolean()
            Return (If(Bits, "")).Select(Function(c) c = "1"c).ToArray()
        End Function

        Public Shared Function BitsToString(ByVal Bits As Boolean()) As String
            Return String.Concat(Bits.Select(Function(b) If(b, "1", "0")))
        End Function
    End Class

    ''' <summary>
    ''' Whole-file reads and writes for the small data files in the data folder.
    ''' </summary>
    Public Module FileData
        Public Function IsValidFile(ByVal FilePath As String) As Boolean
            Return File.Exists(FilePath) AndAlso New FileInfo(FilePath).Length > 0
        End Function

        Public Function GetByteArray(ByVal FilePath As String) As Byte()
            Return File.ReadAllBytes(FilePath)
        End Function

        Public Sub SetFileData(ByVal FilePath As String, ByVal Data As Byte())
            File.WriteAllBytes(FilePath, Data)
        End Sub
    End Module
End Namespace

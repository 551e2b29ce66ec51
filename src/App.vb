''' <summary>
''' The program's settings and its password hash.
''' </summary>
Public Module App
    Public Property Configuration As AppConfiguration

    ''' <summary>
    ''' Reads the settings file, writing the defaults first when there is none.
    ''' </summary>
    Public Sub Initialize()
        Configuration = New AppConfiguration()
        Configuration.Initialize()
    End Sub

    Public Function EncryptPassword(ByVal Text As String) As String
        Return Security.EncryptStringSHA256(Text)
    End Function
End Module

Namespace Global.App2
    ''' <summary>
    ''' The program's hidden strings. Their table is not part of the source, so every number gives
    ''' an empty string.
    ''' </summary>
    Friend NotInheritable Class StringResources
        Public Shared Function GetString(ByVal Id As Integer) As String
            Return String.Empty
        End Function
    End Class
End Namespace

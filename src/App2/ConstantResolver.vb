Namespace Global.App2
    ''' <summary>
    ''' The program's hidden constants. Their table is not part of the source, so every number
    ''' gives 0.
    ''' </summary>
    Friend NotInheritable Class ConstantResolver
        Public Shared Function GetValue(ByVal Id As Integer) As Integer
            Return 0
        End Function

        Public Shared Function GetInt32(ByVal Id As Integer) As Integer
            Return GetValue(Id)
        End Function
    End Class
End Namespace

' Stand-in for the maker's library NorthernApex (form validation): binds settings to check boxes
' and text boxes, keeps a range rule for each text box and checks it on request.
Namespace Global.NorthernApex.Windows.Forms
    Public Class FormValidator
        Private mRules As New Dictionary(Of Control, Func(Of Double, Boolean))

        ''' <summary>
        ''' Raised when Validate sends the focus to a field that failed its rule.
        ''' </summary>
        Public Event MovingFocusToControl(ByVal Ctrl As Control)

        Public Sub BindConfig(ByVal Box As CheckBox, ByVal Value As Boolean)
            Box.Checked = Value
        End Sub

        Public Sub BindConfig(ByVal Box As TextBox, ByVal Value As Double, ByVal Min As Double, ByVal Max As Double,
                              ByVal MinInclusive As Boolean, ByVal MaxInclusive As Boolean)
            BindConfig(Box, Value, Min, Max, -1, MinInclusive, MaxInclusive)
        End Sub

        ''' <summary>
        ''' Decimals is the number of decimal places the value may have; -1 allows any.
        ''' </summary>
        Public Sub BindConfig(ByVal Box As TextBox, ByVal Value As Double, ByVal Min As Double, ByVal Max As Double,
                              ByVal Decimals As Integer, ByVal MinInclusive As Boolean, ByVal MaxInclusive As Boolean)
            Box.Text = Value.ToString()
            mRules(Box) = Function(v) (Decimals < 0 OrElse Math.Round(v, Decimals) = v) AndAlso
                                      (v > Min OrElse (MinInclusive AndAlso v = Min)) AndAlso
                                      (v < Max OrElse (MaxInclusive AndAlso v = Max))
        End Sub

        ''' <summary>
        ''' True when the control has no rule or its text is a number that keeps it. Otherwise the
        ''' focus moves to the control and False is returned.
        ''' </summary>
        Public Function Validate(ByVal Ctrl As Control) As Boolean
            Dim Rule As Func(Of Double, Boolean) = Nothing
            Dim Value As Double
            If Not mRules.TryGetValue(Ctrl, Rule) OrElse (Double.TryParse(Ctrl.Text, Value) AndAlso Rule(Value)) Then Return True
            RaiseEvent MovingFocusToControl(Ctrl)
            Ctrl.Focus()
            Return False
        End Function
    End Class
End Namespace

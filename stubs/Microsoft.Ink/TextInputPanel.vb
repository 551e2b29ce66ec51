' Stand-in for Microsoft.Ink's TextInputPanel (the pen input panel): it keeps the in-place state
' and input area it is given. There is no pen panel here, so its visibility never changes.
Namespace Global.Microsoft.Ink.TextInput
    Public Class TextInputPanel
        Private mInPlaceState As Integer

        Public Event InPlaceVisibilityChanged As EventHandler
        Public Event InPlaceStateChanged As EventHandler

        Public Property InPlaceState As Integer
            Get
                Return mInPlaceState
            End Get
            Set(ByVal Value As Integer)
                If Value <> mInPlaceState Then
                    mInPlaceState = Value
                    RaiseEvent InPlaceStateChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public Property PanelInputArea As Integer
    End Class
End Namespace

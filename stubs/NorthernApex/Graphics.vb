' Stand-in for the maker's library NorthernApex (image resources): the button and menu images the
' options dialog shows, as blank transparent placeholders of their size.
Namespace Global.NorthernApex.My.Resources
    Public NotInheritable Class Graphics
        Public NotInheritable Class Actions
            Public Shared ReadOnly Property ok_button_green As Bitmap
                Get
                    Return New Bitmap(16, 16)
                End Get
            End Property

            Public Shared ReadOnly Property gnome_window_close As Bitmap
                Get
                    Return New Bitmap(16, 16)
                End Get
            End Property
        End Class

        Public NotInheritable Class Portal
            Public NotInheritable Class Menu16X16
                Public Shared ReadOnly Property cog As Bitmap
                    Get
                        Return New Bitmap(16, 16)
                    End Get
                End Property

                Public Shared ReadOnly Property antenna As Bitmap
                    Get
                        Return New Bitmap(16, 16)
                    End Get
                End Property

                Public Shared ReadOnly Property lock_2 As Bitmap
                    Get
                        Return New Bitmap(16, 16)
                    End Get
                End Property
            End Class
        End Class
    End Class
End Namespace

' Stand-in for the maker's library NorthernApex (forms): the maker's logo control, showing a
' blank placeholder image of its size, 225 x 133.

Namespace Global.NorthernApex
    Public Class RenleTroRFIDLogo225x133
        Inherits PictureBox

        Public Sub New()
            Me.Size = New Size(225, 133)
            Me.Image = New Bitmap(225, 133)
        End Sub
    End Class
End Namespace

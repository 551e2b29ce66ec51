''' <summary>
''' Asks for a password: a masked box with OK and Cancel.
''' </summary>
Public Class frmEnterPassword
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    ''' <summary>
    ''' The controls are created, placed and added by hand in this constructor, so each new control
    ''' must also be put in the AddRange list or it will not be shown.
    ''' </summary>
    Public Sub New()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()

        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(12, 15)
        Me.lblPassword.Text = "Password:"
        Me.txtPassword.Location = New System.Drawing.Point(12, 35)
        Me.txtPassword.Size = New System.Drawing.Size(256, 20)
        ' The typed characters are masked with the system password character.
        Me.txtPassword.UseSystemPasswordChar = True
        Me.btnOK.Location = New System.Drawing.Point(112, 70)
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.Text = "OK"
        ' Giving the buttons a DialogResult lets a click close a modal ShowDialog with OK or
        ' Cancel without any click handler.
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnCancel.Location = New System.Drawing.Point(193, 70)
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel

        ' Enter presses OK and Esc presses Cancel.
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(280, 107)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblPassword, Me.txtPassword, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Enter Password"
    End Sub

    ''' <summary>
    ''' The text comes back as typed, untrimmed and unhashed. It can still be read after ShowDialog
    ''' returns, because a closed modal form is hidden rather than disposed.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return Me.txtPassword.Text
        End Get
    End Property
End Class

Partial Class frmOptions
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblOptionName As System.Windows.Forms.Label
    Friend WithEvents lblSeparator As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkEnableEmailNotifications As System.Windows.Forms.CheckBox
    Friend WithEvents lblSMTPServerName As System.Windows.Forms.Label
    Friend WithEvents txtSMTPServerName As System.Windows.Forms.TextBox
    Friend WithEvents lblFromAdrs As System.Windows.Forms.Label
    Friend WithEvents txtFromAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblToAddress As System.Windows.Forms.Label
    Friend WithEvents txtToAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents btnSendTestEmail As System.Windows.Forms.Button
    Friend WithEvents lblSQLConnectionString As System.Windows.Forms.Label
    Friend WithEvents txtSQLConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents btnSQLTest As System.Windows.Forms.Button
    Friend WithEvents btnTestConnection As System.Windows.Forms.Button
    Friend WithEvents lblSpeedwayIPAddress As System.Windows.Forms.Label
    Friend WithEvents lblHostIPAdrs As System.Windows.Forms.Label
    Friend WithEvents txtHostIPAdrs As System.Windows.Forms.TextBox
    Friend WithEvents lblRG900Info As System.Windows.Forms.Label
    Friend WithEvents lblRG900Status As System.Windows.Forms.Label
    Friend WithEvents lblNewPassword1 As System.Windows.Forms.Label
    Friend WithEvents txtNewPassword1 As System.Windows.Forms.TextBox
    Friend WithEvents lblNewPassword2 As System.Windows.Forms.Label
    Friend WithEvents txtNewPassword2 As System.Windows.Forms.TextBox
    Friend WithEvents btnSetNewPassword As System.Windows.Forms.Button
    Friend WithEvents lblCurrentPassword As System.Windows.Forms.Label
    Friend WithEvents txtCurrentPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblRG900Power As System.Windows.Forms.Label
    Friend WithEvents txtRFIDPower As System.Windows.Forms.TextBox
    Friend WithEvents lblRG900PowerUoM As System.Windows.Forms.Label
    Friend WithEvents tbcPanels As System.Windows.Forms.TabControl
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents tabRFIDReader As System.Windows.Forms.TabPage
    Friend WithEvents tabSecurity As System.Windows.Forms.TabPage
    Friend WithEvents tabDatabase As System.Windows.Forms.TabPage
    Friend WithEvents tabEmailNotification As System.Windows.Forms.TabPage
    Friend WithEvents tlpMenu As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnSecurity As System.Windows.Forms.Button
    Friend WithEvents btnRFIDReader As System.Windows.Forms.Button
    Friend WithEvents btnGeneral As System.Windows.Forms.Button
    Friend WithEvents txtRFIDIPAddressValue As System.Windows.Forms.TextBox
    Friend WithEvents btnRFIDPing As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents tabOptions As System.Windows.Forms.Panel
    Friend WithEvents lblViewOnly As System.Windows.Forms.Label
    Friend WithEvents txtDeviceName As System.Windows.Forms.TextBox
    Friend WithEvents txtReaderPort As System.Windows.Forms.TextBox
    Friend WithEvents txtReaderTimeout As System.Windows.Forms.TextBox
    Friend WithEvents cbImpinjSuppressHubLEDs As System.Windows.Forms.CheckBox
    Friend WithEvents cbNoDRMode As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' The layout: the menu buttons on the left, the pages of tbcPanels on the right, OK and
    ''' Cancel below. The fields sit directly on their pages.
    ''' </summary>
    Private Sub MyConstructor()
        Me.tlpMenu = New System.Windows.Forms.TableLayoutPanel()
        Me.btnGeneral = New System.Windows.Forms.Button()
        Me.btnRFIDReader = New System.Windows.Forms.Button()
        Me.btnSecurity = New System.Windows.Forms.Button()
        Me.lblOptionName = New System.Windows.Forms.Label()
        Me.tabOptions = New System.Windows.Forms.Panel()
        Me.lblViewOnly = New System.Windows.Forms.Label()
        Me.tbcPanels = New System.Windows.Forms.TabControl()
        Me.tabGeneral = New System.Windows.Forms.TabPage()
        Me.tabRFIDReader = New System.Windows.Forms.TabPage()
        Me.tabSecurity = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDeviceName = New System.Windows.Forms.TextBox()
        Me.lblSpeedwayIPAddress = New System.Windows.Forms.Label()
        Me.txtRFIDIPAddressValue = New System.Windows.Forms.TextBox()
        Me.btnRFIDPing = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtReaderPort = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtReaderTimeout = New System.Windows.Forms.TextBox()
        Me.lblRG900Power = New System.Windows.Forms.Label()
        Me.txtRG900TxPower_dBm = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtRxSensitivity = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cbAnt1 = New System.Windows.Forms.CheckBox()
        Me.cbAnt2 = New System.Windows.Forms.CheckBox()
        Me.cbAnt3 = New System.Windows.Forms.CheckBox()
        Me.cbAnt4 = New System.Windows.Forms.CheckBox()
        Me.cbImpinjSuppressHubLEDs = New System.Windows.Forms.CheckBox()
        Me.cbNoDRMode = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword2Current = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPassword2New1 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPassword2New2 = New System.Windows.Forms.TextBox()
        Me.btnSetNewPassword2 = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()

        'tlpMenu: one button a row
        Me.tlpMenu.ColumnCount = 1
        Me.tlpMenu.RowCount = 3
        Me.tlpMenu.Location = New System.Drawing.Point(12, 12)
        Me.tlpMenu.Size = New System.Drawing.Size(130, 105)
        For Row As Integer = 0 To 2
            Me.tlpMenu.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35))
        Next
        Me.tlpMenu.Controls.Add(Me.btnGeneral, 0, 0)
        Me.tlpMenu.Controls.Add(Me.btnRFIDReader, 0, 1)
        Me.tlpMenu.Controls.Add(Me.btnSecurity, 0, 2)
        SetMenuButton(Me.btnGeneral, "btnGeneral", "General")
        SetMenuButton(Me.btnRFIDReader, "btnRFIDReader", "RFID Reader")
        SetMenuButton(Me.btnSecurity, "btnSecurity", "Security")

        Me.lblOptionName.AutoSize = True
        Me.lblOptionName.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
        Me.lblOptionName.Location = New System.Drawing.Point(155, 12)

        'tabOptions: its note shows only in view-only mode
        Me.tabOptions.Location = New System.Drawing.Point(155, 32)
        Me.tabOptions.Size = New System.Drawing.Size(430, 22)
        Me.lblViewOnly.AutoSize = True
        Me.lblViewOnly.Text = "View only: the settings cannot be changed without the password."
        Me.tabOptions.Controls.Add(Me.lblViewOnly)

        Me.tbcPanels.Location = New System.Drawing.Point(155, 58)
        Me.tbcPanels.Size = New System.Drawing.Size(430, 320)
        Me.tbcPanels.TabPages.AddRange(New System.Windows.Forms.TabPage() {Me.tabGeneral, Me.tabRFIDReader, Me.tabSecurity})
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Text = "General"
        Me.tabRFIDReader.Name = "tabRFIDReader"
        Me.tabRFIDReader.Text = "RFID Reader"
        Me.tabSecurity.Name = "tabSecurity"
        Me.tabSecurity.Text = "Security"

        'tabGeneral
        AddField(Me.tabGeneral, Me.Label2, "Device name:", Me.txtDeviceName, 15, 200)

        'tabRFIDReader
        AddField(Me.tabRFIDReader, Me.lblSpeedwayIPAddress, "Reader address:", Me.txtRFIDIPAddressValue, 15, 150)
        Me.btnRFIDPing.Location = New System.Drawing.Point(330, 13)
        Me.btnRFIDPing.Text = "Ping"
        Me.tabRFIDReader.Controls.Add(Me.btnRFIDPing)
        AddField(Me.tabRFIDReader, Me.Label8, "Reader port:", Me.txtReaderPort, 45, 80)
        AddField(Me.tabRFIDReader, Me.Label9, "Reader timeout:", Me.txtReaderTimeout, 75, 80)
        AddField(Me.tabRFIDReader, Me.lblRG900Power, "Transmit power (dBm):", Me.txtRG900TxPower_dBm, 105, 80)
        AddField(Me.tabRFIDReader, Me.Label6, "Receive sensitivity (dBm):", Me.txtRxSensitivity, 135, 80)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 165)
        Me.GroupBox3.Size = New System.Drawing.Size(400, 50)
        Me.GroupBox3.Text = "Enabled antennas"
        Dim Antennas As System.Windows.Forms.CheckBox() = {Me.cbAnt1, Me.cbAnt2, Me.cbAnt3, Me.cbAnt4}
        For Idx As Integer = 0 To 3
            Antennas(Idx).AutoSize = True
            Antennas(Idx).Location = New System.Drawing.Point(15 + Idx * 60, 20)
            Antennas(Idx).Text = CStr(Idx + 1)
        Next
        Me.GroupBox3.Controls.AddRange(Antennas)
        Me.cbImpinjSuppressHubLEDs.AutoSize = True
        Me.cbImpinjSuppressHubLEDs.Location = New System.Drawing.Point(12, 225)
        Me.cbImpinjSuppressHubLEDs.Text = "Suppress hub LEDs"
        Me.cbNoDRMode.AutoSize = True
        Me.cbNoDRMode.Location = New System.Drawing.Point(12, 250)
        Me.cbNoDRMode.Text = "No-DR mode"
        Me.tabRFIDReader.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox3, Me.cbImpinjSuppressHubLEDs, Me.cbNoDRMode})

        'tabSecurity
        AddField(Me.tabSecurity, Me.Label3, "Current password 2:", Me.txtPassword2Current, 15, 150)
        AddField(Me.tabSecurity, Me.Label4, "New password 2:", Me.txtPassword2New1, 45, 150)
        AddField(Me.tabSecurity, Me.Label5, "Repeat new password 2:", Me.txtPassword2New2, 75, 150)
        Me.txtPassword2Current.UseSystemPasswordChar = True
        Me.txtPassword2New1.UseSystemPasswordChar = True
        Me.txtPassword2New2.UseSystemPasswordChar = True
        Me.btnSetNewPassword2.Location = New System.Drawing.Point(170, 105)
        Me.btnSetNewPassword2.Size = New System.Drawing.Size(150, 25)
        Me.btnSetNewPassword2.Text = "Set password 2"
        Me.tabSecurity.Controls.Add(Me.btnSetNewPassword2)

        'OK and Cancel
        Me.btnOK.Location = New System.Drawing.Point(400, 388)
        Me.btnOK.Size = New System.Drawing.Size(90, 28)
        Me.btnOK.Text = "OK"
        Me.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCancel.Location = New System.Drawing.Point(495, 388)
        Me.btnCancel.Size = New System.Drawing.Size(90, 28)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText

        'frmOptions
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(600, 428)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.tlpMenu, Me.lblOptionName, Me.tabOptions, Me.tbcPanels, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"

        AddHandler Me.btnOK.Click, AddressOf OnOkClicked
        AddHandler Me.btnCancel.Click, AddressOf OnCancelClicked
        AddHandler Me.btnSetNewPassword2.Click, AddressOf OnSaveClicked
        AddHandler Me.btnGeneral.Click, AddressOf TabButton_Click
        AddHandler Me.btnRFIDReader.Click, AddressOf TabButton_Click
        AddHandler Me.btnSecurity.Click, AddressOf TabButton_Click
        AddHandler Me.btnRFIDPing.Click, AddressOf btnPing_Click
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Shared Sub SetMenuButton(ByVal Button As System.Windows.Forms.Button, ByVal Name As String, ByVal Text As String)
        Button.Dock = System.Windows.Forms.DockStyle.Fill
        Button.Name = Name
        Button.Text = Text
        Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Button.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
    End Sub

    ''' <summary>
    ''' Puts a label and its text box on a page, one row at the given height.
    ''' </summary>
    Private Shared Sub AddField(ByVal Page As System.Windows.Forms.TabPage, ByVal Caption As System.Windows.Forms.Label, ByVal Text As String,
                                ByVal Box As System.Windows.Forms.TextBox, ByVal Top As Integer, ByVal Width As Integer)
        Caption.AutoSize = True
        Caption.Location = New System.Drawing.Point(12, Top + 3)
        Caption.Text = Text
        Box.Location = New System.Drawing.Point(170, Top)
        Box.Width = Width
        Page.Controls.AddRange(New System.Windows.Forms.Control() {Caption, Box})
    End Sub
End Class

' Lets the user edit reader, antenna and validation settings held in App.Configuration and writes
' them back. On load, BindValidationRules creates the validated bindings and fills
' mEnabledAntennas, and InitializeGUI fills the other fields. OK validates the two numeric fields
' and only then calls SaveToConfiguration, which reuses mEnabledAntennas, so OnLoad must run
' first. A separate save handler changes Password2 on its own, without going through validation.
Imports Westwind.Utilities.Configuration

Partial Public Class frmOptions
    Inherits System.Windows.Forms.Form

    'Local variables to deal with enabled RF Tx antennas

    ''' <summary>
    ''' Read in options from configuration settings
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Each control in tabOptions is hidden when _isEnabledMode is true and shown otherwise.
        For Each t As Control In tabOptions.Controls
            t.Visible = Not _isEnabledMode
        Next
        _currentTab = Nothing

        InitializeGUI(tabGeneral)
        ActivateTabPage(tabGeneral, Nothing)

        'Set up validation object
        _validator = New NorthernApex.Windows.Forms.FormValidator()
        ' The handler is attached before the rules are bound, so a failing field always brings its
        ' own tab page forward.
        AddHandler _validator.MovingFocusToControl, AddressOf mValidator_MovingFocusToControl

        BindValidationRules()
    End Sub

    Private Sub OnSaveClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Trim(txtPassword2Current.Text) = App.Configuration.Password2 Then
            If txtPassword2New1.Text = txtPassword2New2.Text Then
                ' The two new entries are compared untrimmed, but the stored value is trimmed. So
                ' "abc " and "abc" are rejected as a mismatch.
                App.Configuration.Password2 = Trim(txtPassword2New1.Text)
                App.Configuration.Write()
                txtPassword2Current.Text = Nothing
                txtPassword2New1.Text = Nothing
                txtPassword2New2.Text = Nothing
                Return
            End If
            ' Reached when the current password matches but the two new entries differ. Nothing is
            ' written in this case.
            MessageBox.Show("", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions))
            Return
        End If
        ' Reached when the trimmed current entry does not equal the stored Password2.
        MessageBox.Show("", "", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions))
    End Sub

#Region "Handle saving / cancel"
    Private Sub OnOkClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If ValidateAll() Then
            SaveToConfiguration()

            ' Setting DialogResult closes a modally shown form. When validation fails, the dialog
            ' stays open.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub
    Private Sub OnCancelClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Checks the fields BindValidationRules binds; the first failing one gets the focus.
    ''' </summary>
    Private Function ValidateAll() As Boolean
        ' AndAlso stops at the first failure, so only one field at a time receives the focus.
        Return _validator.Validate(txtRxSensitivity) AndAlso _validator.Validate(txtRG900TxPower_dBm)
    End Function

    Private Sub SaveToConfiguration()
        Dim Config As AppConfiguration = App.Configuration
        Config.SuppressHubLEDs = cbImpinjSuppressHubLEDs.Checked
        Config.UseNoDRMode = cbNoDRMode.Checked
        ' CInt and CDbl rely on ValidateAll having passed. Called in any other order, they can
        ' throw on text that is not numeric.
        Config.RX_sensitivity_dBm = CInt(txtRxSensitivity.Text)
        Config.RG900_Tx_Power_dBm = CDbl(txtRG900TxPower_dBm.Text)
        ' Indices 0 to 3 hold antennas 1 to 4. The array must already hold at least four entries
        ' from BindValidationRules.
        mEnabledAntennas(0) = cbAnt1.Checked
        mEnabledAntennas(1) = cbAnt2.Checked
        mEnabledAntennas(2) = cbAnt3.Checked
        mEnabledAntennas(3) = cbAnt4.Checked
        Config.Enabled_TX_Antennas = App2.BitStringUtil.BitsToString(mEnabledAntennas)
        Config.ReaderAddress = txtRFIDIPAddressValue.Text
        Config.Write()
    End Sub
#End Region

    ''' <summary>
    ''' Fills the fields that BindValidationRules does not bind.
    ''' </summary>
    Private Sub InitializeGUI(ByVal Page As TabPage)
        txtRFIDIPAddressValue.Text = App.Configuration.ReaderAddress
        txtDeviceName.Text = App.Configuration.DeviceName
        txtReaderPort.Text = CStr(App.Configuration.ReaderPort)
        txtReaderTimeout.Text = CStr(App.Configuration.ReaderTimeout)
    End Sub


    'Handle validation
    Public Sub mValidator_MovingFocusToControl(ByVal Ctrl As System.Windows.Forms.Control)
        ' If the control's parent is not a TabPage, TryCast yields Nothing, and Nothing is what
        ' gets passed on.
        ActivateTabPage(TryCast(Ctrl.Parent, TabPage), Nothing)
    End Sub


    ''' <summary>
    ''' Initialize GUI from configuration object
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindValidationRules()
        'Load from configuration
        _validator.BindConfig(cbImpinjSuppressHubLEDs, App.Configuration.SuppressHubLEDs)
        _validator.BindConfig(cbNoDRMode, App.Configuration.UseNoDRMode)

        _validator.BindConfig(txtRxSensitivity, App.Configuration.RX_sensitivity_dBm, -100, 100, 0, True, True)

        ' The upper bound is the configuration's default power, so values above that default fail
        ' validation.
        _validator.BindConfig(txtRG900TxPower_dBm, App.Configuration.RG900_Tx_Power_dBm, -20, AppConfiguration.default_RG900TxPowerdBm, True, True)


        'Load antenna enabled values
        mEnabledAntennas = App2.BitStringUtil.StringToBits(App.Configuration.Enabled_TX_Antennas)
        ' These checkboxes are filled here rather than bound to the validator, because they share
        ' one bit string in the configuration.
        cbAnt1.Checked = mEnabledAntennas(0)
        cbAnt2.Checked = mEnabledAntennas(1)
        cbAnt3.Checked = mEnabledAntennas(2)
        cbAnt4.Checked = mEnabledAntennas(3)
    End Sub
End Class

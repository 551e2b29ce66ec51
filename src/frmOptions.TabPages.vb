' Holds the options form's logic for checking and saving its settings, switching tab pages from a
' menu of buttons, and pinging the reader address. ValidateOptions checks the inputs in a fixed
' order and reports only the first problem, opening that field's tab page and focusing the field.
' SaveOptions copies the fields and antenna checkboxes into App.Configuration and then writes it.
' Menu buttons and tab pages are paired by name: each name is a resource-string prefix plus the
' other's name with a resolved number of leading characters cut off. _currentTab tracks the page
' shown.
Imports App2

Partial Public Class frmOptions
    Inherits System.Windows.Forms.Form

#Region "Members"

#End Region

#Region "OK Button"

    ''' <summary>
    ''' The If/ElseIf order sets which error wins: the antenna check comes first, then the device
    ''' name, then the reader address, port and timeout. Each branch returns a Boolean made by
    ''' comparing a resolved constant with zero.
    ''' </summary>
    Private Function ValidateOptions() As Boolean
        ' Plain And (not AndAlso) evaluates all four comparisons. The message is shown only when
        ' each checkbox's 0/1 state equals its own resolved constant.
        If If(cbAnt1.Checked, 1, 0) = ConstantResolver.GetInt32(4284) And
           If(cbAnt2.Checked, 1, 0) = ConstantResolver.GetInt32(4288) And
           If(cbAnt3.Checked, 1, 0) = ConstantResolver.GetInt32(4292) And
           If(cbAnt4.Checked, 1, 0) = ConstantResolver.GetInt32(4296) Then
            MessageBox.Show(StringResources.GetString(5647), StringResources.GetString(5688), CType(ConstantResolver.GetInt32(4300), MessageBoxButtons), CType(ConstantResolver.GetInt32(4304), MessageBoxIcon), CType(ConstantResolver.GetInt32(4308), MessageBoxDefaultButton), CType(ConstantResolver.GetInt32(4312), MessageBoxOptions))
            ' SelectTabButton recolours the menu and opens the page, so the message and focus land
            ' on the antenna page.
            SelectTabButton(btnRFIDReader)
            cbAnt1.Focus()
            Return ConstantResolver.GetInt32(4316) <> 0
        ElseIf Not _validator.Validate(txtDeviceName) Then
            'Highlight the tab page with the first error
            MessageBox.Show(StringResources.GetString(5705), StringResources.GetString(5688), CType(ConstantResolver.GetInt32(4320), MessageBoxButtons), CType(ConstantResolver.GetInt32(4324), MessageBoxIcon), CType(ConstantResolver.GetInt32(4328), MessageBoxDefaultButton), CType(ConstantResolver.GetInt32(4332), MessageBoxOptions))
            ' Selects the page by its key. ActivateTabPage is not called, so _currentTab and
            ' lblOptionName are left as they were.
            tbcPanels.SelectedTab = tbcPanels.TabPages(StringResources.GetString(4423))
            txtDeviceName.Focus()
            Return ConstantResolver.GetInt32(4336) <> 0
        ElseIf Not _validator.Validate(txtRFIDIPAddressValue) Then
            MessageBox.Show(StringResources.GetString(5837), StringResources.GetString(5688), CType(ConstantResolver.GetInt32(4340), MessageBoxButtons), CType(ConstantResolver.GetInt32(4344), MessageBoxIcon), CType(ConstantResolver.GetInt32(4348), MessageBoxDefaultButton), CType(ConstantResolver.GetInt32(4352), MessageBoxOptions))
            tbcPanels.SelectedTab = tbcPanels.TabPages(StringResources.GetString(5956))
            txtRFIDIPAddressValue.Focus()
            Return ConstantResolver.GetInt32(4356) <> 0
        ElseIf Not _validator.Validate(txtReaderPort) Then
            MessageBox.Show(StringResources.GetString(5971), StringResources.GetString(5688), CType(ConstantResolver.GetInt32(4360), MessageBoxButtons), CType(ConstantResolver.GetInt32(4364), MessageBoxIcon), CType(ConstantResolver.GetInt32(4368), MessageBoxDefaultButton), CType(ConstantResolver.GetInt32(4372), MessageBoxOptions))
            tbcPanels.SelectedTab = tbcPanels.TabPages(StringResources.GetString(5956))
            txtReaderPort.Focus()
            Return ConstantResolver.GetInt32(4376) <> 0
        ElseIf Not _validator.Validate(txtReaderTimeout) Then
            MessageBox.Show(StringResources.GetString(6072), StringResources.GetString(5688), CType(ConstantResolver.GetInt32(4380), MessageBoxButtons), CType(ConstantResolver.GetInt32(4384), MessageBoxIcon), CType(ConstantResolver.GetInt32(4388), MessageBoxDefaultButton), CType(ConstantResolver.GetInt32(4392), MessageBoxOptions))
            tbcPanels.SelectedTab = tbcPanels.TabPages(StringResources.GetString(5956))
            txtReaderTimeout.Focus()
            Return ConstantResolver.GetInt32(4396) <> 0
        Else
            Return ConstantResolver.GetInt32(4400) <> 0
        End If
    End Function

    ''' <summary>
    ''' CInt and CDbl throw InvalidCastException on text that does not convert, so the port and
    ''' timeout boxes must hold numeric text first.
    ''' </summary>
    Private Sub SaveOptions()
        'Save configuration details
        App.Configuration.DeviceName = txtDeviceName.Text
        App.Configuration.ReaderAddress = txtRFIDIPAddressValue.Text
        App.Configuration.ReaderPort = CInt(txtReaderPort.Text)
        App.Configuration.ReaderTimeout = CDbl(txtReaderTimeout.Text)

        mEnabledAntennas(ConstantResolver.GetInt32(4404)) = cbAnt1.Checked
        mEnabledAntennas(ConstantResolver.GetInt32(4408)) = cbAnt2.Checked
        mEnabledAntennas(ConstantResolver.GetInt32(4412)) = cbAnt3.Checked
        mEnabledAntennas(ConstantResolver.GetInt32(4416)) = cbAnt4.Checked

        ' Runs after all four antenna slots are set, so the stored string reflects every checkbox.
        App.Configuration.Enabled_TX_Antennas = BitStringUtil.BitsToString(mEnabledAntennas)
        ' Comes last so the written configuration includes every value assigned above.
        App.Configuration.Write()
    End Sub
#End Region

#Region "Activate tab page"

    Private Sub ActivateTabPage(button As Button)
        If button Is Nothing Then Return

        ' The page name is built from the button's name. Substring throws
        ' ArgumentOutOfRangeException if the button name is shorter than the resolved cut length.
        ' A missing or non-TabPage control gives Nothing, and the next call then does nothing.
        Dim page As TabPage = TryCast(FindControl(tbcPanels, StringResources.GetString(6185) & button.Name.Substring(ConstantResolver.GetInt32(4420))), TabPage)
        ActivateTabPage(page, button)
    End Sub


    ''' <summary>
    ''' A button may be passed as Nothing. Its label is then found through GetButtonName, the
    ''' inverse of the mapping in the overload above.
    ''' </summary>
    Private Sub ActivateTabPage(page As TabPage, button As Button)
        If page Is Nothing Then Return

        'Exit this function if the tab page that is being passed is already the active tab page
        If page.Equals(_currentTab) Then Return

        'Activate the tabPage passed
        tbcPanels.SelectedTab = page
        ' _currentTab changes only here. Setting tbcPanels.SelectedTab directly leaves it
        ' pointing at the earlier page.
        _currentTab = page

        'Find the button of the current tab page
        If button Is Nothing Then button = FindButton(tlpMenu, GetButtonName(page))

        ' The label text is taken from the menu button, so it matches what the user clicked.
        If button IsNot Nothing Then
            lblOptionName.Text = button.Text & StringResources.GetString(6192)
        Else
            'This button can't be found
            lblOptionName.Text = StringResources.GetString(6209)
        End If
    End Sub

    ''' <summary>
    ''' Guards only the panel, because FindControl reads parent.Controls with no null check.
    ''' </summary>
    Private Function FindButton(panel As TableLayoutPanel, name As String) As Button
        If panel Is Nothing Then Return Nothing
        Return TryCast(FindControl(panel, name), Button)
    End Function

    ''' <summary>
    ''' Recursively returns a control given the name
    ''' </summary>
    Private Function FindControl(parent As Control, name As String) As Control
        ' Direct children are checked before any subtree is searched, so a same-named direct child
        ' wins over a deeper match. The case rule comes from the resolved Boolean passed to
        ' String.Compare.
        For Each child As Control In parent.Controls
            If String.Compare(child.Name, name, ConstantResolver.GetInt32(4424) <> 0) = 0 Then Return child
        Next
        ' Each child's subtree is searched in order, and the first hit is returned. With no match
        ' anywhere, the result is Nothing.
        For Each child As Control In parent.Controls
            Dim found As Control = FindControl(child, name)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Substring throws if the page name is shorter than the resolved cut length.
    ''' </summary>
    Private Function GetButtonName(page As TabPage) As String
        Return StringResources.GetString(6222) & page.Name.Substring(ConstantResolver.GetInt32(4428))
    End Function

    Private Sub TabButton_Click(sender As Object, e As EventArgs)
        ' A sender that is not a Button gives Nothing. SelectTabButton then only resets the
        ' colours.
        Dim button As Button = TryCast(sender, Button)
        SelectTabButton(button)
    End Sub

    ''' <summary>
    ''' The loop casts every control in tlpMenu to Button, so a non-Button child there would throw
    ''' InvalidCastException.
    ''' </summary>
    Private Sub SelectTabButton(ByVal button As Button)
        'Change the button color of button not used
        For Each otherButton As Button In Me.tlpMenu.Controls
            otherButton.ForeColor = Colors.DefaultForeColor
        Next

        If Not button Is Nothing Then
            'Change the button color of current button
            button.ForeColor = Colors.SelectedForeColor

            'Activate tab page according to the button click
            ActivateTabPage(button)
        End If

    End Sub

    ''' <summary>
    ''' Days are dropped, because only Hours and Minutes are kept. For example, 1.02:30:45 becomes
    ''' 02:30 plus the resolved seconds value.
    ''' </summary>
    Private Shared Function TrimSeconds(ByVal value As TimeSpan) As TimeSpan
        Return New TimeSpan(value.Hours, value.Minutes, ConstantResolver.GetInt32(4432))
    End Function


    ''' <summary>
    ''' Send is synchronous, so this handler blocks for up to the 2000 ms timeout before Enabled is
    ''' set again.
    ''' </summary>
    Private Sub btnPing_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        btnRFIDPing.Enabled = ConstantResolver.GetInt32(4436) <> 0
        PingHost(txtRFIDIPAddressValue.Text)
        btnRFIDPing.Enabled = ConstantResolver.GetInt32(4440) <> 0
    End Sub

    ''' <summary>
    ''' Pings the address once and says whether it answered. A name that does not resolve counts
    ''' as no answer (it throws a PingException, or under Mono a SocketException).
    ''' </summary>
    Private Sub PingHost(ByVal Address As String)
        ' Stays False on a non-Success status such as TimedOut, and on any exception. An empty
        ' address throws inside Send and is reported as no answer.
        Dim Answered As Boolean = False
        Try
            Using Pinger As New System.Net.NetworkInformation.Ping()
                Answered = Pinger.Send(Address, 2000).Status = System.Net.NetworkInformation.IPStatus.Success
            End Using
        Catch ex As Exception
        End Try
        MessageBox.Show(Address & If(Answered, " answered.", " did not answer."), "Ping")
    End Sub
#End Region

End Class

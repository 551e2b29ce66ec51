Imports System.Reflection

''' <summary>
''' STA because the forms and their message boxes run on the test thread; Order(1) puts this fixture
''' with MainWindowTests.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA), Order(1)>
Public Class OptionsTests
    ''' <summary>
    ''' The settings file that App.Initialize reads; when it is missing, Initialize writes it with
    ''' the defaults, as the first test checks right after SetUp.
    ''' </summary>
    Private ReadOnly SettingsFile As String = Path.Combine(App2.BitStringUtil.GetDataFolderPath(), "VisibilityPortal.xml")

    <SetUp>
    Public Sub FreshSettings()
        ' Deleting it before App.Initialize makes each test start from the default settings.
        File.Delete(SettingsFile)
        App.Initialize()
    End Sub

    ''' <summary>
    ''' Reaches the form's controls through non-public instance properties by name. A wrong name
    ''' makes GetProperty return Nothing, and the GetValue call then throws; callers use the result
    ''' late-bound.
    ''' </summary>
    Private Shared Function Field(Frm As Form, Name As String) As Object
        Return GetType(frmOptions).GetProperty(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Frm)
    End Function

    Private Shared Sub Invoke(Frm As Form, Name As String)
        ' Calls a non-public handler the way a click would, with the form as sender and empty
        ' event args.
        GetType(frmOptions).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Frm, {Frm, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Closes every message box the code under test opens, and counts them.
    ''' </summary>
    Private Shared Function CountMessages(Action As Action) As Integer
        Dim Count As Integer = 0
        ' A Windows Forms timer ticks on the test thread, including while a modal message box runs
        ' its message loop, so the boxes that Action opens get closed from inside that loop.
        Using Closer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        ' Every open form other than frmOptions is counted as a
                                        ' message box.
                                        For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is frmOptions).ToList()
                                            Count += 1
                                            Box.Close()
                                        Next
                                    End Sub
            Closer.Start()
            Action()
        End Using
        Return Count
    End Function

    <Test>
    Public Sub FirstStartWritesDefaultsAndAnEditIsReadAtTheNextStart()
        Dim Xml As String = File.ReadAllText(SettingsFile)
        StringAssert.Contains("<ReaderAddress>127.0.0.1</ReaderAddress>", Xml)
        StringAssert.Contains("<Enabled_TX_Antennas>1111</Enabled_TX_Antennas>", Xml)
        ' Only the address is edited, so the second Initialize must read the edit and leave every
        ' other value at its default.
        File.WriteAllText(SettingsFile, Xml.Replace("127.0.0.1", "127.0.0.3"))
        App.Initialize()
        Assert.AreEqual("127.0.0.3", App.Configuration.ReaderAddress)
        Assert.AreEqual(AppConfiguration.default_RG900TxPowerdBm, App.Configuration.RG900_Tx_Power_dBm)
    End Sub

    <Test>
    Public Sub OkStoresTheFieldsAndWritesThem()
        Using Frm As New frmOptions(True)
            Frm.Show()
            Assert.AreEqual("127.0.0.1", Field(Frm, "txtRFIDIPAddressValue").Text)
            Field(Frm, "txtRG900TxPower_dBm").Text = "25"
            Field(Frm, "txtRxSensitivity").Text = "-70"
            ' Unchecking antenna 3 turns the third character of Enabled_TX_Antennas to 0: 1111
            ' becomes 1101.
            Field(Frm, "cbAnt3").Checked = False
            Field(Frm, "txtRFIDIPAddressValue").Text = "127.0.0.9"
            Invoke(Frm, "OnOkClicked")
            Assert.AreEqual(DialogResult.OK, Frm.DialogResult)
        End Using
        ' Reloading from the file shows that OK wrote the values, rather than only keeping them in
        ' memory.
        App.Initialize()
        Assert.AreEqual(25.0, App.Configuration.RG900_Tx_Power_dBm)
        Assert.AreEqual(-70, App.Configuration.RX_sensitivity_dBm)
        Assert.AreEqual("1101", App.Configuration.Enabled_TX_Antennas)
        Assert.AreEqual("127.0.0.9", App.Configuration.ReaderAddress)
    End Sub

    <Test>
    Public Sub PowerOutOfRangeKeepsTheDialogOpenOnItsPage()
        Using Frm As New frmOptions(True)
            Frm.Show()
            Field(Frm, "txtRG900TxPower_dBm").Text = "99"
            Invoke(Frm, "OnOkClicked")
            Assert.AreEqual(DialogResult.None, Frm.DialogResult)
            Assert.AreSame(Field(Frm, "tabRFIDReader"), Field(Frm, "tbcPanels").SelectedTab)
        End Using
        ' The configuration still holds the default, so an OK that is rejected stores nothing.
        Assert.AreEqual(AppConfiguration.default_RG900TxPowerdBm, App.Configuration.RG900_Tx_Power_dBm)
    End Sub

    <Test>
    Public Sub Password2IsStoredOnlyWithTheRightCurrentOneAndTwoEqualNewOnes()
        Using Frm As New frmOptions(True)
            Frm.Show()
            ' The current password is right, but the two new ones differ, so there is one message
            ' and Password2 is unchanged.
            Field(Frm, "txtPassword2Current").Text = "portal2"
            Field(Frm, "txtPassword2New1").Text = "one"
            Field(Frm, "txtPassword2New2").Text = "two"
            Assert.AreEqual(1, CountMessages(Sub() Invoke(Frm, "OnSaveClicked")))
            Assert.AreEqual("portal2", App.Configuration.Password2)
            Field(Frm, "txtPassword2New2").Text = "one"
            Assert.AreEqual(0, CountMessages(Sub() Invoke(Frm, "OnSaveClicked")))
            ' A successful save clears the current-password field.
            Assert.AreEqual("", Field(Frm, "txtPassword2Current").Text)
        End Using
        App.Initialize()
        Assert.AreEqual("one", App.Configuration.Password2)
    End Sub

    <Test>
    Public Sub WrongPasswordOpensTheDialogViewOnly()
        ' False opens the dialog view-only: the fields and OK are disabled and the view-only label
        ' shows.
        Using Frm As New frmOptions(False)
            Frm.Show()
            Assert.IsFalse(Field(Frm, "txtRG900TxPower_dBm").Enabled)
            Assert.IsFalse(Field(Frm, "btnOK").Enabled)
            Assert.IsTrue(Field(Frm, "lblViewOnly").Visible)
        End Using
    End Sub
End Class

''' <summary>
''' frmMain as the program starts it, with no reader listening (nothing listens on 127.0.0.1:5084
''' outside the other fixtures' tests). The window fixtures run first: under Mono the first window
''' opens the X display, which fails now and then while other fixtures' threads are running.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA), Order(1)>
Public Class MainWindowTests

    <SetUp>
    Public Sub FreshSettings()
        File.Delete(Path.Combine(App2.BitStringUtil.GetDataFolderPath(), "VisibilityPortal.xml"))
    End Sub

    Private Shared Function Find(Frm As Form, Name As String) As Control
        Return Frm.Controls.Find(Name, True)(0)
    End Function

    ''' <summary>
    ''' Answers each password prompt that opens with the next of Answers, and closes each message
    ''' box; returns how many message boxes there were.
    ''' </summary>
    Private Shared Function AnswerPrompts(Answers As Queue(Of String), Action As Action) As Integer
        Dim Messages As Integer = 0
        Using Answerer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler Answerer.Tick, Sub()
                                          For Each Dlg As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                              If (TypeOf Dlg Is frmEnterPassword) Then
                                                  Dlg.Controls.OfType(Of TextBox)().First().Text = Answers.Dequeue()
                                                  CType(Dlg.AcceptButton, Button).PerformClick()
                                              ElseIf (Not TypeOf Dlg Is frmMain) Then
                                                  Messages += 1
                                                  Dlg.Close()
                                              End If
                                          Next
                                      End Sub
            Answerer.Start()
            Action()
        End Using
        Return Messages
    End Function

    ' The window opens with its version, the reader red, the Core offline and the
    ' "Contacting Core..." page.
    <Test>
    Public Sub StartsWithReaderAndCoreOffline()
        Using Frm As New frmMain()
            Frm.Show()
            Application.DoEvents()
            StringAssert.StartsWith("Visibility Portal v", Find(Frm, "lblTitle").Text)
            Assert.AreEqual(Drawing.Color.Red, Find(Frm, "lblReaderStatus").BackColor)
            Assert.AreEqual("Core: offline", Find(Frm, "lblCoreStatus").Text)
            Assert.AreEqual(0, CType(Find(Frm, "TabControl"), DevExpress.XtraTab.XtraTabControl).SelectedTabPageIndex)
            Assert.IsTrue(SystemManager.GetSystemManager().StopRunning(5000))
        End Using
    End Sub

    ' After an unhandled exception, answering Yes to "continue running?" clears the exit flag.
    <Test>
    Public Sub UnhandledException_YesKeepsTheApplication()
        Dim AppType As Type = GetType(frmMain).Assembly.GetType("App2.MainApplication")
        Dim Args As New ApplicationServices.UnhandledExceptionEventArgs(True, New Exception("test"))
        Using Answerer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler Answerer.Tick, Sub()
                                          For Each Dlg As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is frmMain).ToList()
                                              Dlg.Controls.OfType(Of Button)().First(Function(B) B.Text = "Yes").PerformClick()
                                          Next
                                      End Sub
            Answerer.Start()
            AppType.GetMethod("OnUnhandledException", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Activator.CreateInstance(AppType), {Args})
        End Using
        Assert.IsFalse(Args.ExitApplication)
    End Sub

    ' Quit asks for the password; a wrong one shows the message and the window stays, the
    ' right one closes it and stops the SystemManager.
    <Test>
    Public Sub QuitNeedsTheShutdownPassword()
        Dim Frm As New frmMain()
        Frm.Show()
        Assert.AreEqual(1, AnswerPrompts(New Queue(Of String)({"wrong"}), AddressOf Frm.Close))
        Assert.IsTrue(Frm.Visible)

        Assert.AreEqual(0, AnswerPrompts(New Queue(Of String)({"portal"}), AddressOf Frm.Close))
        Assert.IsTrue(Frm.IsDisposed)
        Assert.IsFalse(SystemManager.GetSystemManager().IsStarted)
    End Sub
End Class

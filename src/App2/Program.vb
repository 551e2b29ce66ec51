' Starts a Windows Forms application through the Visual Basic application framework. Main builds
' the single MainApplication, stores it in a shared field and calls Run, after which the base
' class calls the overridden OnInitialize, OnCreateMainForm and the other hooks. Processor
' affinity, form defaults and the license usage mode test use integers returned by
' ConstantResolver, and user-facing text comes from StringResources by index. StartApplication
' reads the stored instance, so it relies on Main having run first.
Imports Visibility_Portal
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Global.App2
    Friend NotInheritable Class MainApplication
        Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

        ''' <summary>
        ''' Set once by Main before Run; Instance and StartApplication read it, so it is Nothing
        ''' until Main runs.
        ''' </summary>
        Private Shared _instance As MainApplication

        Public Sub New()
            ' ApplicationDefined authentication leaves the current principal to the application
            ' rather than taking the Windows user.
            MyBase.New(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.ApplicationDefined)
            MyBase.IsSingleInstance = IS_SINGLE_INSTANCE
            MyBase.EnableVisualStyles = ENABLE_VISUAL_STYLES
            MyBase.SaveMySettingsOnExit = SAVE_SETTINGS_ON_EXIT
            MyBase.ShutDownStyle = SHUTDOWN_STYLE
        End Sub

        ''' <summary>
        ''' The applications's entry point
        ''' </summary>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)> _
        <STAThread()> _
        Public Shared Sub Main(ByVal args As String())
            ' The instance is stored before Run so that code running during startup can reach it
            ' through Instance.
            _instance = New MainApplication()
            _instance.Run(args)
        End Sub

        ''' <summary>
        ''' The application object
        ''' </summary>
        Public Shared ReadOnly Property Instance As MainApplication
            Get
                Return _instance
            End Get
        End Property

        ''' <summary>
        ''' Shows a message when the main form is missing or has no window handle yet, then closes
        ''' any splash screen; exceptions are shown in a message, not rethrown.
        ''' </summary>
        Public Shared Sub StartApplication()
            Try
                If Instance.MainForm Is Nothing OrElse Not Instance.MainForm.IsHandleCreated Then
                    MessageBox.Show(StringResources.GetString(334))
                End If

                If Instance.SplashScreen IsNot Nothing Then
                    ' From another thread it re-invokes itself on the splash screen's thread, so
                    ' the main form check runs again there and Close happens on the thread that
                    ' owns the splash screen.
                    If Instance.SplashScreen.InvokeRequired Then
                        Instance.SplashScreen.Invoke(New MethodInvoker(AddressOf StartApplication))
                    Else
                        Instance.SplashScreen.Close()
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format(StringResources.GetString(405), ex.Message))
            End Try
        End Sub

        Public Shared Function IsRunningInMode() As Boolean
            ' LicenseManager.UsageMode is either Runtime or Designtime, and it is compared against
            ' the mode number supplied by ConstantResolver.
            Return LicenseManager.UsageMode = CType(ConstantResolver.GetValue(16), LicenseUsageMode)
        End Function

        Public Shared Sub ApplyFormDefaults(ByVal form As Form)
            ' Each property is cast from a resolved integer, and the three box flags are True for
            ' any nonzero value.
            form.AutoScaleMode = CType(ConstantResolver.GetValue(20), AutoScaleMode)
            form.FormBorderStyle = CType(ConstantResolver.GetValue(24), FormBorderStyle)
            form.ControlBox = ConstantResolver.GetValue(28) <> 0
            form.MaximizeBox = ConstantResolver.GetValue(32) <> 0
            form.MinimizeBox = ConstantResolver.GetValue(36) <> 0
            form.StartPosition = CType(ConstantResolver.GetValue(40), FormStartPosition)
            form.WindowState = CType(ConstantResolver.GetValue(44), FormWindowState)
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            MyBase.MainForm = New frmMain()
        End Sub

        ''' <summary>
        ''' Left empty, so no splash screen is created by this class.
        ''' </summary>
        Protected Overrides Sub OnCreateSplashScreen()

        End Sub

        Protected Overrides Function OnInitialize(ByVal commandLineArgs As ReadOnlyCollection(Of String)) As Boolean
            Thread.CurrentThread.Name = StringResources.GetString(456)
            ' Sets the processor affinity to the resolved bit mask, so the process runs only on
            ' processors whose bits are set.
            Process.GetCurrentProcess().ProcessorAffinity = New IntPtr(ConstantResolver.GetValue(48))
            Return MyBase.OnInitialize(commandLineArgs)
        End Function

        Protected Overrides Function OnStartup(eventArgs As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
            Return MyBase.OnStartup(eventArgs)
        End Function

        Protected Overrides Function OnUnhandledException(ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean
            Dim result As DialogResult = MessageBox.Show(String.Format("A fatal application error has occured:" & vbCrLf & vbCrLf & "{0}" & vbCrLf & vbCrLf & "Do you wish to continue running the application?", e.Exception.Message), "Unhandled Exception Has Occured", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            ' Answering No ends the application; Yes keeps it running after the error.
            e.ExitApplication = (result = DialogResult.No)

            Return MyBase.OnUnhandledException(e)
        End Function

    End Class
End Namespace

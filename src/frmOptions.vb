<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmOptions
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer

    Friend WithEvents txtPassword2Current As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword2New1 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPassword2New2 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnSetNewPassword2 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtRxSensitivity As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tabRG900 As System.Windows.Forms.TabPage
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtRG900TxPower_dBm As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cbAnt4 As System.Windows.Forms.CheckBox
    Friend WithEvents cbAnt3 As System.Windows.Forms.CheckBox
    Friend WithEvents cbAnt2 As System.Windows.Forms.CheckBox
    Friend WithEvents cbAnt1 As System.Windows.Forms.CheckBox

#Region "Member Variables"

    Protected _textInputPanel As Microsoft.Ink.TextInput.TextInputPanel
    Protected mCurrentExpProcCode As Byte = IntegerNotFound

    ''' <summary>
    ''' This is declared without New, so it stays Nothing until code elsewhere assigns a reader
    ''' control.
    ''' </summary>
    Protected mReaderCtrl As LLRPControl
    ''' <summary>
    ''' This array is not sized here, so it stays Nothing until code elsewhere assigns it.
    ''' </summary>
    Protected mEnabledAntennas() As Boolean

    Private _currentTab As TabPage = Nothing

    ''' <summary>
    ''' The constructor replaces this initial value with its ViewOnly argument right after
    ''' MyConstructor runs, and before EnableConfigurationChanges reads it.
    ''' </summary>
    Private _isEnabledMode As Boolean = (SystemNotFound <> 0)
    Private _validator As NorthernApex.Windows.Forms.FormValidator

    Private Const IntegerNotFound As Byte = Byte.MaxValue
    Private Const SystemNotFound As Integer = 0
    Private Const c_TIP_SettingsStores_InPlaceState As Integer = 0
    Private Const c_TIP_SettingsStores_PanelInputArea As Integer = 0

    ''' <summary>
    ''' The fore colors of the menu buttons.
    ''' </summary>
    Private NotInheritable Class Colors
        Public Shared ReadOnly DefaultForeColor As Color = SystemColors.ControlText
        Public Shared ReadOnly SelectedForeColor As Color = Color.Blue
    End Class

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Add an Explicit parameterized constructor to specify the View Only mode
    ''' during construction of the form.
    ''' </summary>
    ''' 
    ''' <param name="ViewOnly">
    ''' A Boolean representing the mode "View Only" (default) or 
    ''' "Configuration Changes Allowed."
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ViewOnly As Boolean)

        'Preform the shared component instantiation
        MyConstructor()

        'set the field value with the provided parameter
        _isEnabledMode = ViewOnly

        'translate the field value into the appropriate UI state.
        EnableConfigurationChanges(_isEnabledMode)

        'set any graphics
        btnOK.Image = NorthernApex.My.Resources.Graphics.Actions.ok_button_green
        btnCancel.Image = NorthernApex.My.Resources.Graphics.Actions.gnome_window_close

        ' The menu buttons get their 16x16 images in code at construction, not from designer
        ' resources, so replacing an image means changing these lines.
        btnGeneral.Image = NorthernApex.My.Resources.Graphics.Portal.Menu16X16.cog
        btnRFIDReader.Image = NorthernApex.My.Resources.Graphics.Portal.Menu16X16.antenna
        btnSecurity.Image = NorthernApex.My.Resources.Graphics.Portal.Menu16X16.lock_2

        'setup the Tablet Ink Pad instace to be used in the dialog
        _textInputPanel = New Microsoft.Ink.TextInput.TextInputPanel
        ' The handlers are attached before InPlaceState and PanelInputArea are assigned, so any
        ' state change caused by those assignments already reaches them.
        With _textInputPanel
            AddHandler .InPlaceVisibilityChanged, AddressOf OnInPlaceVisibilityChanged
            AddHandler .InPlaceStateChanged, AddressOf OnInPlaceStateChanged
            ' The initial in-place state and input area come from the c_TIP_SettingsStores
            ' constants rather than being chosen inside this form.
            .InPlaceState = c_TIP_SettingsStores_InPlaceState
            .PanelInputArea = c_TIP_SettingsStores_PanelInputArea
        End With

    End Sub

    ''' <summary>
    ''' With False the dialog is view-only: the fields on its pages and OK are disabled.
    ''' </summary>
    Private Sub EnableConfigurationChanges(ByVal Enabled As Boolean)
        For Each Page As TabPage In tbcPanels.TabPages
            For Each Ctrl As Control In Page.Controls
                Ctrl.Enabled = Enabled
            Next
        Next
        btnOK.Enabled = Enabled
    End Sub

    Private Sub OnInPlaceVisibilityChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub OnInPlaceStateChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' When disposing is False the call comes from the finalizer, and other managed objects may
        ' already be finalized, so only the base class cleanup runs.
        If disposing Then
            If _components IsNot Nothing Then
                _components.Dispose()
            End If
        End If
        ' The base class is always called, whatever the disposing argument, so the form's own
        ' window handle and controls are released in both paths.
        MyBase.Dispose(disposing)
    End Sub

End Class

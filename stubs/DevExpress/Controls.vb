' Stand-in for DevExpress's tab control, tab page and progress panel (and the enums and
' appearance settings the designer sets on them), on Windows Forms' TabControl, TabPage and Panel.

Namespace Global.DevExpress.Utils
    Public Enum DefaultBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseFont As Boolean
    End Class

    Public Class AppearanceObject
        Public Property BackColor As Color
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions
    End Class

    Public Class LookAndFeelSettings
        Public Property SkinName As String
        Public Property UseDefaultLookAndFeel As Boolean
    End Class
End Namespace

Namespace Global.DevExpress.XtraEditors.Controls
    Public Enum BorderStyles
        NoBorder
    End Enum
End Namespace

Namespace Global.DevExpress.XtraTab
    Public Class XtraTabControl
        Inherits TabControl
        Implements ComponentModel.ISupportInitialize

        Public Property BorderStyle As XtraEditors.Controls.BorderStyles
        Public Property PaintStyleName As String

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return CType(Me.SelectedTab, XtraTabPage)
            End Get
            Set(value As XtraTabPage)
                Me.SelectedTab = value
            End Set
        End Property

        Public Property SelectedTabPageIndex As Integer
            Get
                Return Me.SelectedIndex
            End Get
            Set(value As Integer)
                Me.SelectedIndex = value
            End Set
        End Property

        ''' <summary>
        ''' False shrinks the tab headers to nothing, so only code switches the pages.
        ''' </summary>
        Public WriteOnly Property ShowTabHeader As Utils.DefaultBoolean
            Set(value As Utils.DefaultBoolean)
                If (value = Utils.DefaultBoolean.False) Then
                    Me.Appearance = TabAppearance.FlatButtons
                    Me.ItemSize = New Size(0, 1)
                    Me.SizeMode = TabSizeMode.Fixed
                End If
            End Set
        End Property

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class XtraTabPage
        Inherits TabPage

        Public Class PageAppearance
            Public ReadOnly Property PageClient As New Utils.AppearanceObject
        End Class

        ''' <summary>
        ''' Kept only: the page already has the control color the designer sets here.
        ''' </summary>
        Public ReadOnly Property Appearance As New PageAppearance
    End Class
End Namespace

Namespace Global.DevExpress.XtraWaitForm
    ''' <summary>
    ''' A panel that shows its Caption centered, in AppearanceCaption's font and Appearance's back
    ''' color where their options say so.
    ''' </summary>
    Public Class ProgressPanel
        Inherits Panel

        Private mCaption As String

        Public ReadOnly Property Appearance As New Utils.AppearanceObject
        Public ReadOnly Property AppearanceCaption As New Utils.AppearanceObject
        Public ReadOnly Property AppearanceDescription As New Utils.AppearanceObject
        Public ReadOnly Property LookAndFeel As New Utils.LookAndFeelSettings
        Public Property CaptionToDescriptionDistance As Integer

        Public Property Caption As String
            Get
                Return mCaption
            End Get
            Set(value As String)
                mCaption = value
                Me.Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If (Me.Appearance.Options.UseBackColor) Then
                e.Graphics.Clear(Me.Appearance.BackColor)
            End If
            TextRenderer.DrawText(e.Graphics, mCaption, If(Me.AppearanceCaption.Options.UseFont, Me.AppearanceCaption.Font, Me.Font),
                                  Me.ClientRectangle, Me.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class
End Namespace

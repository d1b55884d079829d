Imports System.ComponentModel


Friend Class QDiRadioButton
    Inherits RadioButton
    Implements ISupportInitialize

    Private mAutoHeight As Boolean
    <DefaultValue(False), Category("QDExtension"), Description("If True the control changes its height to display its full content")> _
    Public Property AutoHeight() As Boolean
        Get
            Return Me.mAutoHeight
        End Get
        Set(ByVal Value As Boolean)
            Me.mAutoHeight = Value
            DoResize()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        DoResize()
        MyBase.OnTextChanged(e)
    End Sub

    Private mInSizeChanged As Boolean
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        ' Guards against re-entry from DoResize's own height change.
        If Me.AutoHeight Then
            If Not mInSizeChanged Then
                mInSizeChanged = True
                DoResize()
                MyBase.OnSizeChanged(e)
                mInSizeChanged = False
            End If
        Else
            MyBase.OnSizeChanged(e)
        End If
    End Sub

    'Must be done this way to avoid side effects in Syncfusion Labels
    Private Sub DoResize()
        ' Runs on every text change even when AutoHeight is False. Height is the wrapped text
        ' height at the width less 8 px, plus 4, e.g. 26 px text gives 30. Without a window yet it
        ' measures on the screen, so no window is made before the button has its parent.
        Dim g As Graphics = If(Me.IsHandleCreated, Me.CreateGraphics(), Graphics.FromHwnd(IntPtr.Zero))
        Dim s As Size = g.MeasureString(Me.Text, Me.Font, Me.Width - 8).ToSize()
        g.Dispose()
        If Me.Height <> s.Height + 4 Then
            Me.Height = s.Height + 4
        End If
    End Sub

    Private mThemesEnabled As Boolean
    Public Overridable Property ThemesEnabled() As Boolean
        Get
            Return Me.mThemesEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me.mThemesEnabled = Value
            ' Setting False leaves FlatStyle unchanged.
            If Value Then
                Me.FlatStyle = FlatStyle.System
            End If
        End Set
    End Property

    ''' <summary>
    ''' ISupportInitialize is implemented with no behaviour.
    ''' </summary>
    Public Shadows Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        'Dummy implementation for ISupportInitialise interface
    End Sub

    Public Shadows Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        'Dummy implementation for ISupportInitialise interface
    End Sub
End Class

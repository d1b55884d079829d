Imports System.ComponentModel


''' <summary>
''' Extends the System.Windows.Forms.Label with the features of a QueryDesigner control
''' </summary>
''' <remarks></remarks>
Friend Class QDiLabel
    Inherits Label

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

    ''' <summary>
    ''' Resizes before raising TextChanged.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        DoResize()
        MyBase.OnTextChanged(e)
    End Sub

    Private mInSizeChanged As Boolean
    ''' <summary>
    ''' Guards against re-entry from DoResize's own height change. Nested SizeChanged events are
    ''' not passed to the base.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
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
        ' Runs on every text change even when AutoHeight is False. Height becomes the wrapped
        ' text height at the current width. Without a window yet it measures on the screen, so no
        ' window is made before the label has its parent (as in QDiRadioButton).
        Dim g As Graphics = If(Me.IsHandleCreated, Me.CreateGraphics(), Graphics.FromHwnd(IntPtr.Zero))
        Dim s As Size = g.MeasureString(Me.Text, Me.Font, Me.Width).ToSize()
        g.Dispose()
        If Me.Height <> s.Height Then
            Me.Height = s.Height
        End If
    End Sub

End Class

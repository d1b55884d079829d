' Check box that can fit its height, width or both to its text, recomputed when the text, either
' auto flag or the size changes. DoResize measures the text, with a hidden helper check box when
' connected with BW language "HE" and otherwise by wrapped MeasureString, then sets the size only
' where it differs. A guard flag stops the resize from re-entering itself through the SizeChanged
' it causes.
Imports System.ComponentModel


''' <summary>
''' Extends the System.Windows.Forms.CheckBox with the features of a QueryDesigner control
''' </summary>
''' <remarks></remarks>
Friend Class QDiCheckBox
    Inherits CheckBox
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

    Private mAutoWidth As Boolean
    <DefaultValue(False), Category("QDExtension"), Description("If True the control changes its width to display its full content")> _
    Public Property AutoWidth() As Boolean
        Get
            Return Me.mAutoWidth
        End Get
        Set(ByVal Value As Boolean)
            Me.mAutoWidth = Value
            DoResize()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        DoResize()
        MyBase.OnTextChanged(e)
    End Sub

    Private mInSizeChanged As Boolean
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        If AutoHeight OrElse AutoWidth Then
            ' Setting Height or Width inside DoResize raises SizeChanged again; the flag makes
            ' that nested call skip both the resize and the base event.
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
        ' Does nothing unless an auto flag is set, so OnTextChanged can call it unconditionally.
        If Me.AutoHeight OrElse Me.AutoWidth Then
            Dim g As Graphics = Me.CreateGraphics()
            Dim s As SizeF
            Dim lExceptionThrown As Boolean

            If Me.Text <> "" _
            AndAlso com.sap.bi.et.Communication.CommunicationFactory.Connected = True _
            AndAlso com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.BWLanguage = "HE" Then
                ' Measures through an AutoSize check box holding the same text instead of
                ' MeasureString.
                s = GetCheckBoxSize(Me)
            Else
                Try
                    ' Wraps at the width less 7 px, so the height reflects line breaks at the
                    ' current width.
                    s = g.MeasureString(Me.Text, Me.Font, Me.Width - 7)

                    ' Don't throw an exception for the application just because text size could not be determined
                Catch ex As Exception
                    lExceptionThrown = True
                End Try
            End If

            ' On a failed measurement the size stays as it was.
            If Not lExceptionThrown Then
                Dim qdFontSizeType As QDeFontSizeType = QDgGraphics.FontSizeType(g)
                If qdFontSizeType = QDeFontSizeType.Large OrElse qdFontSizeType = QDeFontSizeType.Custom Then
                    ' Scales the width by DPI, e.g. 100 px at 144 dpi becomes 150.
                    s.Width = Convert.ToInt32(s.Width * (g.DpiX / 96))
                End If

                If AutoHeight AndAlso Me.Height <> CInt(s.Height) + 4 Then
                    ' Pads height by 4 px and width by 15, e.g. a measured height of 17.6 rounds
                    ' to 18 and gives 22.
                    Me.Height = CInt(s.Height) + 4
                End If
                If AutoWidth AndAlso Me.Width <> CInt(s.Width) + 15 Then
                    Me.Width = CInt(s.Width) + 15
                End If
            End If

            g.Dispose()
        End If

    End Sub

    Private mThemesEnabled As Boolean
    Public Overridable Property ThemesEnabled() As Boolean
        Get
            Return Me.mThemesEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me.mThemesEnabled = Value
            ' False leaves FlatStyle as it was.
            If Value Then
                Me.FlatStyle = FlatStyle.System
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty, so designer-generated BeginInit and EndInit calls have something to call.
    ''' </summary>
    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        'Dummy implementation for ISupportInitialise interface
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        'Dummy implementation for ISupportInitialise interface
    End Sub

    ''' <summary>
    ''' One helper reused for every measurement; it is a child of this control only inside
    ''' GetCheckBoxSize.
    ''' </summary>
    Private mCheckBox As New CheckBox

    Private Function GetCheckBoxSize(ByVal iQDiCheckBox As QDiCheckBox) As SizeF
        Dim lSizeOfCheckBox As SizeF

        mCheckBox.AutoSize = True
        mCheckBox.Text = iQDiCheckBox.Text
        ' Adding it gives it a parent, so it takes this control's ambient font before its AutoSize
        ' size is read; removing it right after leaves the child list as before.
        iQDiCheckBox.Controls.Add(mCheckBox)
        lSizeOfCheckBox = mCheckBox.Size
        iQDiCheckBox.Controls.Remove(mCheckBox)

        Return lSizeOfCheckBox
    End Function
End Class

#Region " UCH Comment "

'******************************************************************************
' ComboBox with functionality with a selected item and appearance
' of a readonly item. It is possible to use the item coloring of the
' combobox for readonly items with the notifying events.
'
#End Region

#Region "Imports directives"
Imports System
Imports System.Drawing
Imports System.Windows.Forms

#End Region

''' <summary>
''' Summary of QDuComboBox.
''' </summary>
Partial Friend Class QDuComboBox : Inherits ComboBox

    #Region "Class Member Declarations"
    Private mFixSelectionIndex As Int32
    Private mReadOnly As Boolean
    Private mDrawModeOld As DrawMode
    Private mBackColor As Color
    Private ReadOnly mcBackGroundColor As Color
    Private ReadOnly mcHighlightColor As Color
    Private ReadOnly mcHighlightTextColor As Color
    #End Region

    ''' <summary>
    ''' Initializes a new instance of the <see cref="QDuComboBox" /> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mReadOnly = False
        mDrawModeOld = DrawMode.Normal
        mcBackGroundColor = System.Drawing.SystemColors.Control
        mcHighlightColor = System.Drawing.SystemColors.Highlight
        mcHighlightTextColor = System.Drawing.SystemColors.HighlightText
    End Sub

    ''' <summary>
    ''' Gets or sets a value indicating whether [read only].
    ''' </summary>
    ''' <value><c>true</c> if [read only]; otherwise, <c>false</c>.</value>
    Public Property [ReadOnly]()As Boolean
        Get
            Return mReadOnly
        End Get
        Set
            ' The guard keeps a second switch to read-only from overwriting the saved draw mode
            ' and color with the read-only ones.
            If mReadOnly <> value Then
                mReadOnly = Value
                If mReadOnly Then
                    ' Save these before overriding them; the else branch restores exactly these
                    ' values.
                    mDrawModeOld = DrawMode
                    ' Owner drawing makes OnDrawItem run, which paints the read-only look.
                    DrawMode = DrawMode.OwnerDrawFixed
                    mBackColor = BackColor
                    BackColor = mcBackGroundColor
                    mFixSelectionIndex = SelectedIndex
                Else
                    DrawMode = mDrawModeOld
                    BackColor = mBackColor
                End If
            End If
        End Set
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''
    ' Fixed selection
    '=============================================================================
    ''' <summary>
    ''' Raises the <see cref="E:ComboBox.SelectedItemChanged" /> event.
    ''' </summary>
    ''' <param name="e">An <see cref="E:ComboBox.SelectedItemChanged" />EventArgs" /> containing the event data.</param>
    Protected Overrides Sub OnSelectedItemChanged(ByVal e As EventArgs)
        If mReadOnly Then
            SelectedIndex = mFixSelectionIndex
        Else
            MyBase.OnSelectedItemChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Raises the <see cref="E:ComboBox.SelectedIndexChanged" /> event.
    ''' </summary>
    ''' <param name="e">An <see cref="E:ComboBox.SelectedIndexChanged" />EventArgs" /> containing the event data.</param>
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        If mReadOnly Then
            ' While read-only, any index change is put back to the fixed entry and the base event
            ' is not raised, so listeners see no change.
            SelectedIndex = mFixSelectionIndex
        Else
            MyBase.OnSelectedIndexChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Raises the <see cref="E:ComboBox.Draw" />Item"/> event.
    ''' </summary>
    ''' <param name="e">A <see cref="System.Windows.Forms.DrawItemEventArgs" /> that contains the event data.</param>
    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Dim SelectionBrush As Brush
        Dim BkgBrush As Brush

        If mReadOnly Then
            If e.Index < 0 Then
                ' Index -1 means there is no item to paint, so no entry is kept fixed.
                mFixSelectionIndex = -1
            Else
                ' A highlighted entry gets the highlight colors only if it is the fixed one; other
                ' highlighted entries are left to DrawItem handlers.
                If (e.State And DrawItemState.Selected) <> 0 OrElse (e.State And DrawItemState.Focus) <> 0 Then
                    If e.Index = mFixSelectionIndex Then
                        SelectionBrush = New SolidBrush(mcHighlightTextColor)
                        BkgBrush = New SolidBrush(mcHighlightColor)
                        e.Graphics.FillRectangle(BkgBrush, e.Bounds)
                        e.Graphics.DrawString(Items(e.Index).ToString(), e.Font, SelectionBrush, e.Bounds)
                        SelectionBrush.Dispose()
                        BkgBrush.Dispose()
                    End If
                Else
                    ' The edit portion is always repainted, even when it shows the fixed entry.
                    If e.Index <> mFixSelectionIndex OrElse (e.State And DrawItemState.ComboBoxEdit) <> 0 Then
                        SelectionBrush = New SolidBrush(e.ForeColor)
                        BkgBrush = New SolidBrush(mcBackGroundColor)
                        e.Graphics.FillRectangle(BkgBrush, e.Bounds)
                        e.Graphics.DrawString(Items(e.Index).ToString(), e.Font, SelectionBrush, e.Bounds)
                        SelectionBrush.Dispose()
                        BkgBrush.Dispose()
                    End If
                End If
            End If
        End If
        ' Raises DrawItem in every mode, after the painting above.
        MyBase.OnDrawItem(e)
    End Sub
End Class

''' <summary>
''' Extends the text-box property item so that a free text can carry embedded variable tokens
''' written as &amp;name&amp;, kept in sync with a variable button. The key, mouse and text-change
''' handlers call CheckVariable, which parses the text around the caret, selects the token it finds
''' there and hands that variable to the button. When the button picks or removes a variable, the
''' text and selection captured on LostFocus are restored and the token is inserted or stripped.
''' Pressing Enter runs validation directly, and validation drops blank lines before the base class
''' checks the text.
''' </summary>
Friend Class QDuPropItemTextBoxEdit
    Inherits QDuPropItemTextBox

    ''' <summary>
    ''' Backs Multiline; the setter compares against it so the layout is rebuilt only on a real
    ''' change.
    ''' </summary>
    Private mMultiline As Boolean
    ''' <summary>
    ''' Key code from the latest KeyDown; the KeyPress handler reads it to detect Enter, since
    ''' KeyPress itself carries only a character.
    ''' </summary>
    Private mKeyCode As System.Windows.Forms.Keys = System.Windows.Forms.Keys.None
    'selection, new locale management
    Private mSelectionStart As Integer
    Private mSelectionLength As Integer
    ' original text, new locale management
    Private mText As String

#Region " New Initialization emd Focus handling "
    ''' <summary>
    ''' Limits the variable button to one state and ties it to the text meta characteristic, so it
    ''' offers text variables.
    ''' </summary>
    Protected Overloads Overrides Sub Init()

        MyBase.Init()

        Me.oButtonVariable.ButtonStates = QDeButtonStatesAllowed.One
        Me.oButtonVariable.VariableCharacteristic = QDmMetaBase.MetaText

    End Sub

    Protected Overloads Overrides Sub _OnEnter(ByVal e As System.EventArgs)
        ' Per-instance flag that makes a nested _OnEnter, raised while the base handler runs,
        ' return at once.
        Static sIsEntering As Boolean

        If sIsEntering Then Exit Sub

        sIsEntering = True
        MyBase._OnEnter(e)
        If WithVariables Then
            ' always show text selection to know that variable is clickable!
            Me.oEdit.HideSelection = False
        End If
        sIsEntering = False
    End Sub

    Protected Overloads Overrides Sub _OnLeave(ByVal e As System.EventArgs)
        Static sIsLeaving As Boolean

        MyBase._OnLeave(e)
        If sIsLeaving Then Exit Sub

        sIsLeaving = True
        sIsLeaving = False

    End Sub

    Private Sub oEditLostFocusHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oEdit.LostFocus

        ' store text and selection for correct cursor positioning during variable insertion
        mText = Me.oEdit.Text
        mSelectionLength = Me.oEdit.SelectionLength
        mSelectionStart = Me.oEdit.SelectionStart

    End Sub


    ''' <summary>
    ''' Every key is recorded in mKeyCode before the early exit. While a variable token is current,
    ''' Left collapses the selection to its start and Right moves the caret past its end instead of
    ''' the usual one-character move; KeyUp then looks for the neighbouring token.
    ''' </summary>
    Private Sub oEditKeyDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles oEdit.KeyDown

        mKeyCode = e.KeyCode
        If Not Me.WithVariables OrElse oButtonVariable.Variable Is Nothing Then Exit Sub

        Select Case e.KeyCode
            Case Keys.Left
                Me.oEdit.SelectionLength = 0
                e.Handled = True
            Case Keys.Right
                Me.oEdit.SelectionStart += Me.oEdit.SelectionLength
                Me.oEdit.SelectionLength = 0
                e.Handled = True
        End Select

    End Sub

    ''' <summary>
    ''' Maps arrow keys to a search direction for CheckVariable; in a single-line box Down and Up
    ''' act like Right and Left, while in multiline mode they keep their line movement and start no
    ''' search.
    ''' </summary>
    Private Sub oEditKeyUpHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles oEdit.KeyUp
        Dim i As Integer

        If Not Me.WithVariables Then Exit Sub

        i = 0
        Select Case e.KeyCode
            Case Keys.Left
                i = -1
            Case Keys.Right
                i = +1
            Case Keys.Down
                If Not Me.Multiline Then i = +1
            Case Keys.Up
                If Not Me.Multiline Then i = -1
        End Select
        If i <> 0 Then Me.CheckVariable(i)

    End Sub


    ''' <summary>
    ''' A mouse press runs a forward search from the current caret position.
    ''' </summary>
    Private Sub oEditMouseDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles oEdit.MouseDown

        If Not Me.WithVariables Then Exit Sub

        Me.CheckVariable(+1)

    End Sub

    ''' <summary>
    ''' Parses the text at an offset from the caret; when a token is found there, it selects it and
    ''' makes it the button's variable. The offset is the direction when a variable is already
    ''' current, -1 for forward or neutral searches without one, and 0 for backward searches without
    ''' one. For example, with the caret at 5, no current variable and direction +1, parsing starts
    ''' at 4.
    ''' </summary>
    Private Sub CheckVariable(ByVal iDirection As Integer)
        Static sIsWorking As Boolean
        Dim oNewVariable As QDbVariable
        Dim iInternalPosition, iInternalLength, iVariablePosition As Integer

        ' Selecting, SendKeys and the variable assignment can raise key and text events that call
        ' back in here; the flag makes those nested calls return.
        If sIsWorking Then Exit Sub

        sIsWorking = True
        oNewVariable = Nothing

        If Me.oButtonVariable.Variable IsNot Nothing Then
            iVariablePosition = iDirection
        ElseIf iDirection >= 0 Then
            iVariablePosition = -1
            ' A neutral search without a current variable is treated as forward, so a found token
            ' is selected with Select.
            iDirection = +1
        End If

        If QDbVariable.Parse(Me.oEdit.Text, Me.oEdit.SelectionStart + iVariablePosition _
                    , oNewVariable, iInternalPosition, iInternalLength) Then
            If oNewVariable IsNot Nothing Then

                    If iDirection = +1 Then
                        ' select next variable in forward direction
                        Me.oEdit.Select(iInternalPosition, iInternalLength)
                    Else
                        ' select next variable in backward direction
                        Me.oEdit.SelectionStart = iInternalPosition + iInternalLength
                        ' Puts the caret at the token end and sends Shift+Left once per character,
                        ' leaving the caret at the token start; e.g. a token at 3 with length 6
                        ' starts the caret at 9, and six presses select 3 to 9.
                        SendKeys.SendWait("+{LEFT " & iInternalLength.ToString & "}")
                    End If
            End If
        End If
        ' Runs even when parsing fails, so the button's variable becomes Nothing whenever no token
        ' is found at the caret.
        oButtonVariable.Variable = oNewVariable

        sIsWorking = False

    End Sub

    Private Sub oEditKeyPressHandler(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles oEdit.KeyPress

        Dim oCancelEvent As New System.ComponentModel.CancelEventArgs
        e.Handled = False
        ' Only a keystroke whose KeyDown was Enter triggers validation; the validated step runs
        ' only when the validating step left Cancel unset.
        If mKeyCode <> Keys.Return Then Exit Sub

        TextValidatingHandler(Nothing, oCancelEvent)
        If Not oCancelEvent.Cancel Then TextValidatedHandler(Nothing, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Keeps only the non-empty lines and reports a change when any line was dropped or the base
    ''' validation reports one; e.g. lines a, empty, b become a, b and the result is True.
    ''' </summary>
    Protected Overloads Overrides Function TextValidated() As Boolean
        Dim lsEmptyLines As New System.Collections.ArrayList
        Dim cEmptyLine As String
        Dim bHasChanged As Boolean

        For Each cEmptyLine In Me.oEdit.Lines
            If cEmptyLine <> "" Then lsEmptyLines.Add(cEmptyLine)
        Next
        If Me.oEdit.Lines.Length <> lsEmptyLines.Count Then bHasChanged = True
        Me.oEdit.Lines = CType(lsEmptyLines.ToArray(GetType(String)), String())

        If MyBase.TextValidated() Then bHasChanged = True

        Return bHasChanged
    End Function

    ''' <summary>
    ''' Re-evaluates the token at the caret without a direction, then flags the data control as
    ''' changed.
    ''' </summary>
    Protected Overridable Sub TextChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oEdit.TextChanged
        If WithVariables Then CheckVariable(0)
        Me.DataControlChanged(True)
    End Sub

#End Region ' New Initialization emd Focus handling 


#Region " Value "

    Protected Overrides Property pValue() As Object
        Get
            ' Text equal to the localized placeholder reads back as the multiple-selection marker,
            ' so typing that exact text yields the marker too.
            If Me.oEdit.Text = QDgGlobal.TextPool("248", "(Different texts selected)") Then
                Return QDgConstants.Values.Multiple
            Else
                Return Me.oEdit.Text
            End If
        End Get
        Set(ByVal Value As Object)
            ' For the marker, mText is emptied, so a later variable insertion starts from empty
            ' text rather than the placeholder.
            If QDgConstants.Values.IsMultiple(Value) Then
                Me.oEdit.Text = QDgGlobal.TextPool("248", "(Different texts selected)")
                ' new locale management!
                mText = ""
            Else
                Me.oEdit.Text = CType(Value, String)
                ' new locale management!
                mText = Me.oEdit.Text
            End If
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), _
     System.ComponentModel.Description("Sets or gets the value of the control"), _
     System.ComponentModel.DefaultValue("")> _
    Public Overloads Property Value() As String
        Get
            ' Typed view over the base Value, converted with CType to String.
            Return CType(MyBase.Value, String)
        End Get
        Set(ByVal Value As String)
            MyBase.Value = Value
        End Set
    End Property

#End Region ' Value 

    <System.ComponentModel.Description("Sets or gets if the conrol allows multiline editing"), _
    System.ComponentModel.DefaultValue(False)> _
    Public Property Multiline() As Boolean
        Get
            Return Me.mMultiline
        End Get
        Set(ByVal Value As Boolean)
            ' Nothing changes when the mode is the same, so a height set elsewhere is kept.
            If Value = mMultiline Then Exit Property

            mMultiline = Value
            Me.oEdit.Multiline = Value
            If Value Then
                Me.oEdit.Height = 55
                Me.oEdit.AcceptsReturn = True
                Me.oEdit.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Else
                Me.oEdit.Height = 21
                Me.oEdit.AcceptsReturn = True
                Me.oEdit.ScrollBars = System.Windows.Forms.ScrollBars.None
            End If
            ' Keeps the client panel as tall as the edit box: 55 in multiline mode and 21 in
            ' single-line mode.
            Me.oClientPanel.Height = Me.oEdit.Height
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the text from the copy taken on LostFocus: it removes the previous variable's
    ''' token, restores the saved selection and replaces that selection with the new token plus a
    ''' trailing space. For example, saved text "a b" with the caret at 2 and variable X gives "a
    ''' &amp;X&amp; b". It then re-checks the token at the caret and runs the leave handling.
    ''' </summary>
    Private Sub oButtonVariable_VariableChanged(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oButtonVariable.VariableChanged
        Dim cVariableName As String
        Dim oVariable As QDbVariable

        oVariable = Me.oButtonVariable.Variable
        cVariableName = ""
        If Me.oButtonVariable.mOldVariableName <> "" Then
            cVariableName = "&" + Me.oButtonVariable.mOldVariableName + "&"
            mText = mText.Replace(cVariableName, "")
        End If

        Me.oEdit.Text = mText
        Me.oEdit.SelectionStart = mSelectionStart
        Me.oEdit.SelectionLength = mSelectionLength

        If oVariable IsNot Nothing Then
            Me.oEdit.SelectedText = "&" & oVariable.Name.Value & "& "
        End If


        Me.CheckVariable(0)

        Me._OnLeave(Nothing)

    End Sub

    ''' <summary>
    ''' Shows the text captured on LostFocus with every occurrence of the current variable's token
    ''' removed; without a current variable, the captured text is shown unchanged.
    ''' </summary>
    Private Sub oButtonVariable_RemoveVariable(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oButtonVariable.RemoveVariable
        Dim cVariableName As String
        Dim oVariable As QDbVariable

        oVariable = Me.oButtonVariable.Variable
        cVariableName = ""
        If oVariable IsNot Nothing Then
            cVariableName = "&" & oVariable.Name.Value & "&"
        End If

        If cVariableName <> "" Then
            Me.oEdit.Text = mText.Replace(cVariableName, "")
        Else
            Me.oEdit.Text = mText
        End If

    End Sub

End Class

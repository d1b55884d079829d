' Edits a property that holds one named object (a characteristic value, a constant or a variable)
' as text, with a two-state variable button and an F4 value-help button. Typing clears the cached
' mValue; TextValidating then resolves the text either by parsing it as an &name& variable or by
' checking it on the server through ValidateValue, trying the mode chosen by the variable button
' first and the other one second. The pValue setter writes the object's text and syncs the button,
' and the help, toggle and variable events all pass their result back through Value. In numeric
' mode, the key handlers restrict input to digits, separators and signs.
Imports System.ComponentModel


'(#) Base class for variable properties. Supports Characteristic, Key  and Text variables
Friend Class QDuPropItemTextBoxNamedObject
    Inherits QDuPropItemTextBox

#Region " Fields "

    ' current characteristic whose values are shown
    Private mCharacteristic As QDbCharacteristic
    ''' <summary>
    ''' Backs IsNumeric; numeric mode goes with the formula meta characteristic and filters typed
    ''' characters.
    ''' </summary>
    Private mIsNumeric As Boolean
    ''' <summary>
    ''' When set, pValue reads as Nothing even for non-blank text.
    ''' </summary>
    Private mIsError As Boolean = False

    ''' <summary>
    ''' Last object assigned or resolved; TextChanged resets it to Nothing, which TextValidating
    ''' takes as the signal to resolve the text again.
    ''' </summary>
    Private mValue As Object
    ''' <summary>
    ''' Backs IsConstant; it switches the server check to a fixed object name and makes created
    ''' objects use the Constant flag.
    ''' </summary>
    Private mIsConstant As Boolean = False
    ''' <summary>
    ''' Set by KeyDown for a key outside the digits, separators and signs, and read by KeyPress to
    ''' drop that character in numeric mode.
    ''' </summary>
    Private mNonNumberEntered As Boolean = False
#End Region

#Region " Init/Reset "

    ''' <summary>
    ''' Turns on F4 help and variable support, gives the variable button two states starting
    ''' unchecked, and shows the F4 button as an icon without a caption.
    ''' </summary>
    Protected Overloads Overrides Sub Init()
        MyBase.Init()

        Me.WithF4 = True

        Me.WithVariables = True
        Me.oButtonVariable.ButtonStates = QDeButtonStatesAllowed.Two
        Me.oButtonVariable.Checked = False

        With oButtonF4
            .PresentationStyle = QDiButtonCommand.Presentation.Icon
            .Text = ""
        End With

    End Sub


#End Region ' Init/Reset 

#Region " Value Change Events "
    '(R,ER,Value) Property value
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible), _
    System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), _
    System.ComponentModel.Description("Sets or gets the value of the control"), _
    System.ComponentModel.DefaultValue("")> _
   Public Overloads Property Value() As IQDNamedObject
        Get
            ' Goes through pValue, so blank or placeholder text is reflected here.
            Return CType(pValue, IQDNamedObject)
        End Get
        Set(ByVal Value As IQDNamedObject)
            pValue = Value
        End Set
    End Property

    '(R,ER,Value) Property value
    Protected Overrides Property pValue() As Object
        Get
            ' Blank text or an error state reads as Nothing; otherwise the cached object is
            ' returned, which stays Nothing after any edit until TextValidating runs.
            If Me.oEdit.Text = QDgGlobal.TextPool("248", "(Different texts selected)") Then
                Return QDgConstants.Values.Multiple
            ElseIf Me.oEdit.Text.Trim = "" OrElse mIsError Then
                Return Nothing
            Else
                Return mValue
            End If
        End Get

        Set(ByVal Value As Object)
            If QDgConstants.Values.IsMultiple(Value) Then
                Me.oEdit.Text = QDgGlobal.TextPool("248", "(Different texts selected)")
                Me.oButtonVariable.Variable = Nothing
            ElseIf Value Is Nothing OrElse Value Is QDbVariable.Empty Then
                Me.oEdit.Text = ""
                Me.oButtonVariable.Variable = Nothing
            ElseIf TypeOf Value Is QDbVariable Then
                ' A variable is shown wrapped in ampersands, e.g. a variable named X appears as
                ' &X&, and it becomes the button's variable.
                Me.oEdit.Text = String.Format("&{0}&", CType(Value, IQDNamedObject).Name)
                Me.oButtonVariable.Variable = CType(Value, QDbVariable)
            ElseIf TypeOf Value Is IQDNamedObject Then
                Me.oEdit.Text = CType(Value, IQDNamedObject).Name
                Me.oButtonVariable.Variable = Nothing
            End If
            ' Stored after the text assignment, because setting the text raises TextChanged, which
            ' clears mValue. A value of any other type leaves the text as it is but is still
            ' stored.
            mValue = Value

            ' we do not want variable button handling here!
            Dim bIsInitializing As Boolean = Me.pIsInitializing
            ' The previous flag is saved and restored rather than cleared, so a call made during
            ' initialization leaves it set.
            Me.pIsInitializing = True
            Me.oButtonVariable.Checked = Me.IsVariable
            Me.pIsInitializing = bIsInitializing

        End Set
    End Property

    ''' <summary>
    ''' Checks a non-empty entry on the server, under the characteristic's name or under a fixed
    ''' object name when IsConstant is set, and requests an existence check. On success, cValue is
    ''' replaced by the member text read back from the table and True is returned; empty input
    ''' returns True without a call. In numeric mode, apostrophes become 000 first, e.g. 1'5 is sent
    ''' as 10005, and this rewrite stays in cValue even when the check fails.
    ''' </summary>
    Private Function ValidateValue(ByRef cValue As String, ByRef eErrorList As QDcMessage) As Boolean
        Dim rszxInput As com.sap.bi.et.Communication.RZX0.RSZX_MEMBERTable
        Dim rszxMember As com.sap.bi.et.Communication.RZX0.RSZX_MEMBER
        Dim oEx As com.sap.bi.et.Communication.BExRfcException
        Dim iReturnCode As Integer


        If cValue = "" Then Return True

        rszxInput = New com.sap.bi.et.Communication.RZX0.RSZX_MEMBERTable
        rszxMember = New com.sap.bi.et.Communication.RZX0.RSZX_MEMBER
        If mIsConstant Then
            rszxMember.IOBJNM = "1VALUE"
        Else
            rszxMember.IOBJNM = mCharacteristic.Name.Value
        End If
        If IsNumeric Then cValue = cValue.Replace("'", "000")
        rszxMember.MEMBER_EXT = cValue
        rszxMember.CHECK_EXISTANCE = "X"
        rszxInput.Add(rszxMember)

        oEx = Nothing
        Try
            ' A BExRfcException is kept and a fixed return code is set, so GetServerError2 judges
            ' the outcome in either case.
            com.sap.bi.et.Communication.CommunicationFactory.RZX0.rszxMultiMemberTextGet(Nothing, Nothing, rszxInput, Nothing, iReturnCode)
        Catch ex As com.sap.bi.et.Communication.BExRfcException
            oEx = ex
            iReturnCode = 20000
        End Try

        ' The first table row is read back only when GetServerError2 returns True.
        If QDbMessageManager.GetServerError2(iReturnCode, oEx, eErrorList, 1, "") Then
            rszxMember = rszxInput(0)
            cValue = rszxMember.MEMBER_EXT
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Resolves edited text into a named object and always returns True, so validation is never
    ''' cancelled here. When both interpretations fail, the control is flagged in error, the
    ''' collected server messages are attached, and a plain value is still created from the text.
    ''' </summary>
    Protected Overrides Function TextValidating() As Boolean
        Dim cText As String
        Dim oNamedObject As IQDNamedObject = Nothing
        Dim oVariable As QDbVariable = Nothing
        Dim iInternalPosition, iInternalLength As Integer
        Dim oErrors As QDcMessage = Nothing
        Dim oMessage As QDbMessage

        cText = Me.oEdit.Text
        ' When the base method returns False, nothing is resolved and True is still returned.
        If Not MyBase.TextValidating Then Return True

        If cText = "" Then
            Me.mProperty.Messages.Clear()
            Me.Value = Nothing
            Return True
        End If

        ' mValue is Nothing after any edit, so text that has not changed since the last assignment
        ' is not checked again.
        If mValue Is Nothing Then
            If Me.oButtonVariable.Checked Then
                If QDbVariable.Parse(cText, 0, oVariable, iInternalPosition, iInternalLength) Then
                    oNamedObject = oVariable
                End If
            ElseIf ValidateValue(cText, oErrors) Then
                If IsConstant Then
                    oNamedObject = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, cText, mCharacteristic)
                Else
                    oNamedObject = QDgGlobal.CreateValue(QDeLowHighFlag.Value, cText, mCharacteristic)
                End If
            End If

            If oNamedObject Is Nothing Then
                ' kein Text, Variable, konstant oder Wert, 
                'nach Umschalten auf Variable, Konstant loesen nochmal gegen Wert validieren
                If Me.oButtonVariable.Checked Then
                    If ValidateValue(cText, oErrors) Then
                        If IsConstant Then
                            oNamedObject = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, cText, mCharacteristic)
                        Else
                            oNamedObject = QDgGlobal.CreateValue(QDeLowHighFlag.Value, cText, mCharacteristic)
                        End If
                    End If
                    ' kein Text, Variable, konstant oder Wert, 's gegen Variable oder Konstante validieren
                ElseIf QDbVariable.Parse(cText, 0, oVariable, iInternalPosition, iInternalLength) Then
                    oNamedObject = oVariable
                End If
            End If

            ' The error state and messages are reset before each resolution, so results from an
            ' earlier attempt do not linger.
            Me.pIsError = False
            Me.mProperty.Messages.Clear()
            'Nicht valide ==> Als Wert interpretieren
            If oNamedObject Is Nothing Then
                Me.pIsError = True
                If Not oErrors Is Nothing Then
                    For Each oMessage In oErrors
                        Me.mProperty.Messages.Add(oMessage, False)
                    Next
                End If
                ' The text, possibly carrying the numeric rewrite from ValidateValue, still
                ' becomes a Value, so the entry is kept while flagged.
                oNamedObject = QDgGlobal.CreateValue(QDeLowHighFlag.Value, cText, mCharacteristic)
            End If
            ' Assigning through Value rewrites the text from the object's name and syncs the
            ' variable button.
            Me.Value = oNamedObject

        End If

        Return True
    End Function


#End Region
#Region "Properties"

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), _
     System.ComponentModel.DefaultValue(False)> _
    Public Property IsNumeric() As Boolean
        Get
            Return mIsNumeric
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change re-sets Characteristic, which ends the mutual calls: setting
            ' MetaFormula turns IsNumeric on, which sets MetaFormula again, and the nested
            ' IsNumeric call then finds no change.
            If mIsNumeric <> Value Then
                mIsNumeric = Value
                If Value Then
                    Me.Characteristic = QDmMetaBase.MetaFormula
                End If
            End If
            ' F4 visibility is refreshed on every assignment, changed or not.
            Me.UpdateF4ButtonVisibility()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), _
             System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
     Public Property Characteristic() As QDbCharacteristic
        Get
            Return mCharacteristic
        End Get
        Set(ByVal Value As QDbCharacteristic)
            mCharacteristic = Value
            ' The variable button offers variables for the same characteristic.
            Me.oButtonVariable.VariableCharacteristic = mCharacteristic
            ' Assigning another characteristic never switches numeric mode off.
            If mCharacteristic Is QDmMetaBase.MetaFormula Then Me.IsNumeric = True
        End Set
    End Property


    Public Property IsConstant() As Boolean
        Get
            Return mIsConstant
        End Get
        Set(ByVal Value As Boolean)
            mIsConstant = Value
        End Set
    End Property


    ''' <summary>
    ''' With a resolved value, its type decides; while the value is Nothing, e.g. after an edit or
    ''' with empty text, the variable button's state decides.
    ''' </summary>
    Public ReadOnly Property IsVariable() As Boolean
        Get
            Dim oItem As Object

            oItem = Me.Value
            If oItem Is Nothing Then
                Return Me.oButtonVariable.Checked
            Else
                Return TypeOf oItem Is QDbVariable
            End If
        End Get
    End Property

#End Region
#Region "Key Hanling"
    ''' <summary>
    ''' Classifies the physical key before KeyPress: anything other than the top-row and keypad
    ''' digits and the listed backspace, separator and sign keys marks the keystroke as non-numeric.
    ''' Enter counts as non-numeric too, but KeyPress handles it before filtering.
    ''' </summary>
    Private Sub oEdit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles oEdit.KeyDown
        mNonNumberEntered = False
        If e.KeyCode > Keys.D9 OrElse e.KeyCode < Keys.D0 Then
            If e.KeyCode > Keys.NumPad9 OrElse e.KeyCode < Keys.NumPad0 Then
                If e.KeyCode <> Keys.Back AndAlso e.KeyCode <> Keys.Decimal AndAlso _
                    e.KeyCode <> Keys.Oemcomma AndAlso e.KeyCode <> Keys.OemPeriod AndAlso _
                    e.KeyCode <> Keys.OemMinus AndAlso e.KeyCode <> Keys.Subtract AndAlso _
                    e.KeyCode <> Keys.Oemplus AndAlso e.KeyCode <> Keys.Add Then
                    mNonNumberEntered = True
                End If
            End If
        End If
    End Sub

    Private Sub oEditKeyPressHandler(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles oEdit.KeyPress
        Dim oCancelEvent As New System.ComponentModel.CancelEventArgs

        e.Handled = False
        ' Enter validates first, so it still works in numeric mode even though the character is
        ' dropped below.
        If e.KeyChar = vbCr Then
            TextValidatingHandler(Nothing, oCancelEvent)
            If Not oCancelEvent.Cancel Then TextValidatedHandler(Nothing, EventArgs.Empty)
        End If

        ' In numeric mode, a character is dropped when KeyDown flagged its key, when a modifier
        ' produced something other than a digit, control character or one of , . + -, or when the
        ' text already holds 31 characters besides those four; e.g. -1.234,5 counts as 5.
        If Me.IsNumeric Then
            'Only allow numbers
            If mNonNumberEntered Then
                e.Handled = True
            ElseIf Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) AndAlso ",.+-".IndexOf(e.KeyChar) < 0 Then
                ' A modifier turns an allowed key into a symbol, e.g. Shift+1 into "!".
                e.Handled = True
            ElseIf e.KeyChar <> ControlChars.Back AndAlso Me.oEdit.Text.Replace(",", "").Replace(".", "").Replace("+", "").Replace("-", "").Length >= 31 Then
                ' Backspace is exempt from the length cap, so an over-long text can still be
                ' shortened.
                e.Handled = True
            End If
        End If
    End Sub

#End Region



    ''' <summary>
    ''' Every edit, including the one made by the pValue setter before it stores mValue, clears the
    ''' cache so that TextValidating resolves the text again.
    ''' </summary>
    Private Sub TextChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oEdit.TextChanged
        ' remember change to value
        mValue = Nothing
    End Sub

    '(FM) UpdateF4ButtonVisibility
    Private Sub UpdateF4ButtonVisibility()
        If Me.IsNumeric Then
            If Me.oButtonVariable.Checked Then
                ' may select free text or invalid value
                Me.WithF4 = True
            Else
                ' may select only valid values!
                Me.WithF4 = False
            End If
        Else
            ' may select valid or invalid values
            Me.WithF4 = True
        End If

    End Sub

    '(FM) Handles Control state changes
    Private Sub VariableButtonClickHanlder(ByVal sender As Object, ByVal e As System.EventArgs) Handles oButtonVariable.Click
        ' Unless pIsInitializing is set, a click discards the current value; F4 visibility follows
        ' the button state either way.
        If Not Me.pIsInitializing Then Me.Value = Nothing
        Me.UpdateF4ButtonVisibility()
    End Sub

    '(FM) Handles Control value help button clicks
    Private Sub ValueHelpClickHanlder(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles oButtonF4.Click
        Dim oCommandManager As QDbCommandManager
        Dim oCommandVariable As QDbCommandSelectVariable
        Dim oCommandValue As QDbCommandSelectValue


        ' Runs the variable or value selection command, chosen by IsVariable, preselecting the
        ' current object when it is of the matching kind; the selection becomes the new Value, and
        ' an empty result clears it.
        oCommandManager = QDgGlobal.CommandManager(Me)
        If Me.IsVariable Then
            oCommandVariable = CType(oCommandManager.CommandGet("SelectVariable"), QDbCommandSelectVariable)
            oCommandVariable.IsContextDependent = False
            oCommandVariable.ParameterSelection = QDeParameterSelection.Single
            oCommandVariable.Characteristic = Me.Characteristic
            ' Numeric mode asks for cell variables; otherwise characteristic variables are
            ' requested.
            If IsNumeric Then
                oCommandVariable.VariableType = QDeVariableType.Cell
            Else
                oCommandVariable.VariableType = QDeVariableType.Characteristic
            End If
            If TypeOf Me.Value Is QDbVariable Then
                oCommandVariable.SelectedVariable = CType(Me.Value, QDbVariable)
            End If
            oCommandManager.DoExecuteCommand(oCommandVariable)
            If oCommandVariable.SelectedVariable Is Nothing Then
                Me.Value = Nothing
            Else
                Me.Value = oCommandVariable.SelectedVariable
            End If
        Else
            oCommandValue = CType(oCommandManager.CommandGet("SelectValue"), QDbCommandSelectValue)
            oCommandValue.IsContextDependent = False
            oCommandValue.ParameterSelection = QDeParameterSelection.Single
            oCommandValue.Characteristic = Me.Characteristic
            If TypeOf Me.Value Is QDbValue Then
                oCommandValue.SelectedValue = CType(Me.Value, QDbValue)
            End If
            oCommandManager.DoExecuteCommand(oCommandValue)
            If oCommandValue.SelectedValue Is Nothing Then
                Me.Value = Nothing
            Else
                Me.Value = oCommandValue.SelectedValue
            End If
        End If

        ' Focus returns to the edit box after the selection command.
        oEdit.Select()
    End Sub

    '(FM) Handles Control state changes
    Private Sub CheckStateChangedHandler(ByVal sender As Object, ByVal e As QDaEventArgs) Handles oButtonVariable.CheckStateChanged
        ' Any change of the variable button's check state runs the matching selection command
        ' right away.
        Me.ValueHelpClickHanlder(sender, e)

    End Sub

    '(FM) Handles cahnge of the variable
    Private Sub VariableChangedHandler(ByVal sender As Object, ByVal e As QDaEventArgs) Handles oButtonVariable.VariableChanged
        ' Mirrors the button's variable into Value, which also rewrites the text as &name&.
        If oButtonVariable.Variable Is Nothing Then
            Me.Value = Nothing
        Else
            Me.Value = oButtonVariable.Variable
        End If
        oEdit.Select()
    End Sub


    Private Sub RemoveVariableHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oButtonVariable.RemoveVariable
        ' Clearing the text also clears mValue through TextChanged, and the next validation
        ' resolves the empty text to Nothing.
        Me.oEdit.Text = ""
        oEdit.Select()
    End Sub

End Class

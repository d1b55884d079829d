' Edits one property value in a single-line text box, which can sit beside an optional variable
' button and an optional F4 value-help button inside a client panel. Entering the box suppresses
' command shortcuts and leaving it turns them back on. Leaving also runs the same validation and
' commit path as the WinForms Validating and Validated events. TextValidating clears old messages
' and records new errors through pIsError and mProperty.Messages. TextValidatedHandler then trims
' the text and stores a changed value with DataControlChanged. A key filter can restrict input to
' digits and separators when IsNumber is set.
Imports System.ComponentModel
Friend Class QDuPropItemTextBox : Inherits QDuPropItemBase

    Public Event EditTextChanged()

    ''' <summary>
    ''' Shared by every instance, so while one item runs its leave logic, a Leave raised on any
    ''' other instance in the meantime is ignored until the Finally resets it.
    ''' </summary>
    Private Shared sIsOnLeave As Boolean = False

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Init()
    End Sub

    ''' <summary>
    ''' The static flag guards against reentry in case suppressing shortcuts raises Enter again
    ''' before this call returns.
    ''' </summary>
    Protected Overridable Sub _OnEnter(ByVal e As System.EventArgs)
        Static sIsOnEnter As Boolean

        If sIsOnEnter = False Then
            sIsOnEnter = True

            ' Suppress command shortcuts when editbox is active
            QDiBarItem.SuppressShortcuts()

            sIsOnEnter = False
        End If
    End Sub

    Private Sub oEditOnEnterHandler(ByVal iSender As Object, ByVal e As System.EventArgs) Handles oEdit.Enter
        _OnEnter(e)
    End Sub

    ''' <summary>
    ''' Leaving the edit box commits the value without waiting for a Validating event: it re-enables
    ''' shortcuts, runs validation, and on success runs the validated step.
    ''' </summary>
    Protected Overridable Sub _OnLeave(ByVal e As System.EventArgs)
        If sIsOnLeave = False Then
            sIsOnLeave = True
            Try

            ' reenable command shortcuts when leaving editbox
            Dim lCancel As New System.ComponentModel.CancelEventArgs()
            Static sIsOnEnable As Boolean

            If sIsOnEnable = False Then
                sIsOnEnable = True
                QDiBarItem.EnableShortcuts()
                sIsOnEnable = False
            End If

            ' automatically validate the entered value.
            TextValidatingHandler(Nothing, lCancel)
            ' Cancel holds the negation of TextValidating's result, so the validated step runs
            ' whenever TextValidating (or an override) returns True.
            If lCancel.Cancel = False Then
                ' field could be validated, so put the entered value to the check table
                ' and change the value in the calling program
                TextValidatedHandler(Nothing, EventArgs.Empty)
            End If

            Finally
            sIsOnLeave = False
            End Try
        End If
    End Sub

    Private Sub oEditOnLeaveHandler(ByVal iSender As Object, ByVal e As System.EventArgs) Handles oEdit.Leave
        _OnLeave(e)
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
        Return MyBase.PreProcessMessage(msg)
    End Function

    Protected Sub TextValidatingHandler(ByVal sender As System.Object, _
                                       ByVal e As System.ComponentModel.CancelEventArgs) _
                                       Handles oEdit.Validating
        ' Setting Cancel here also keeps focus in the box when WinForms raises Validating, if
        ' TextValidating returns False.
        e.Cancel = (TextValidating() = False)
    End Sub

#Region "member variables"
    Private mEditable As Boolean = True
    Private mWithVariables As Boolean = True
    Private mWithF4 As Boolean = False
    Private mToUpper As Boolean = False
    Private mMaxTextLength As Integer = 60
    Private mCheckTechnicalName As Boolean = False
    ''' <summary>
    ''' Set for the whole of TextValidatedHandler, so that any TextValidating call raised from
    ''' inside it skips all checks.
    ''' </summary>
    Private mValidatedStarted As Boolean = False        ' to avoid multiple validated calling during closing of query designer
    Private mEditBoxReadOnly As QDeEditBoxReadOnly = QDeEditBoxReadOnly.AsControl
    ''' <summary>
    ''' When True and CheckTechnicalName is on, an empty text passes validation before any
    ''' existence, character or name check runs.
    ''' </summary>
    Public mEmptyTechnicalNameAllowed As Boolean = False
    Private mCheckInteger As Boolean = False
#End Region

#Region "private methods"
    Protected Overridable Sub Init()
        oButtonF4.ImageList = QDgGlobal.ImageList
        oButtonF4.ImageIndex = QDgConstants.IconId.ValueHelp

        oButtonF4.PresentationStyle = QDiButtonCommand.Presentation.Icon
        ' Applies the default length of 60; afterwards the MaxTextLength setter keeps
        ' oEdit.MaxLength in step.
        oEdit.MaxLength = Me.mMaxTextLength
    End Sub

    ''' <summary>
    ''' An empty name returns False without scanning. Otherwise it matches a global element that is
    ''' both reusable and new with the same name, or any structure member with that name. The first
    ''' match ends the loop.
    ''' </summary>
    Private Function ComponentExists(ByVal iTechnicalName As String, ByVal iWithMessage As Boolean) As Boolean
        Dim lExists As Boolean = False
        Dim lElement As QDbElement = Nothing
        If iTechnicalName <> "" Then
            For Each lElement In QDgGlobal.Elements
                If (lElement.Reusable AndAlso lElement.IsNew AndAlso (lElement.Name.Value = iTechnicalName)) OrElse _
                (TypeOf lElement Is IQDStructureMember AndAlso lElement.Name.Value = iTechnicalName) Then
                    lExists = True
                    Exit For
                End If
            Next
        End If
        If lExists AndAlso iWithMessage Then
            pIsError = True
            ' The message text is taken from EditText, the current box content, not from the
            ' iTechnicalName parameter.
            mProperty.Messages.Add(New QDbMessage(Nothing, QDeAreaType.PropertySelector, QDeMessageType.Error, QDeMessageNumber.ERR_ELEMENT_TECHNAME_EXISTS, EditText, "", "", ""), False)
        End If
        Return lExists
    End Function

    ''' <summary>
    ''' Checks the current EditText, not iName. On failure it sets pIsError and copies every message
    ''' returned by sCheckCharacters2, if there are any.
    ''' </summary>
    Private Function CheckCharacters(ByVal iName As String) As Boolean
        Dim lCheck As Boolean = False

        Dim lMessage As QDbMessage = Nothing
        Dim lMessages As QDcMessage = Nothing
        lCheck = QDfSave.sCheckCharacters2(EditText, lMessages)

        If lCheck = False Then
            pIsError = True 'prevent closing of dialog
            If Not lMessages Is Nothing Then
                For Each lMessage In lMessages
                    mProperty.Messages.Add(lMessage, False)
                Next
            End If
        End If
        Return lCheck
    End Function

    Private Function IsInteger(ByVal iText As String, ByVal iWithMessage As Boolean) As Boolean
        Dim lCheck As Boolean

        lCheck = QDpInteger.IsInteger(iText)
        If lCheck = False Then
            If iWithMessage Then
                pIsError = True ' prevent closing of dialog
                mProperty.Messages.Add(New QDbMessage(Nothing, QDeAreaType.PropertySelector, QDeMessageType.Error, QDeMessageNumber.ERR_ENTERED_VALUE_NO_INTEGER, EditText, "", "", ""), False)
            End If
        End If
        Return lCheck
    End Function

    ''' <summary>
    ''' Checks the current EditText. On failure the returned messages are added whatever
    ''' iWithMessage says, and pIsError is set.
    ''' </summary>
    Private Function CheckName(ByVal iName As String, ByVal iWithMessage As Boolean) As Boolean
        Dim lCheck As Boolean = False
        Dim lMessages As QDcMessage = Nothing

        Dim lMessage As QDbMessage = Nothing
        lCheck = QDfSave.sCheckName2(EditText, lMessages)

        If lCheck = False Then
            pIsError = True 'prevent closing of dialog
            For Each lMessage In lMessages
                mProperty.Messages.Add(lMessage, False)
            Next
        End If
        Return lCheck
    End Function
#End Region

#Region "Properties forwarding"
    <DefaultValue(True), _
     Description("Allows to forbid any changes in this TextBox even for ReadOnly = False")> _
    Public Property Editable() As Boolean
        Get
            Return mEditable
        End Get
        Set(ByVal Value As Boolean)
            mEditable = Value
            ' UpdateReadOnly also writes oEdit.ReadOnly, so the call made last decides the box
            ' state.
            oEdit.ReadOnly = Not Value
        End Set
    End Property
    <DefaultValue(""), _
     EditorBrowsable(EditorBrowsableState.Always), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), _
     Description("Sets or gets the value of the control")> _
    Public Overloads Property Value() As String
        Get
            ' avoid to confuse intellisense due to base parameter type = Object with a rw-property of type String
            Return CStr(MyBase.Value)
        End Get
        Set(ByVal Value As String)
            MyBase.Value = Value
        End Set
    End Property

    <DefaultValue(True), Description("This edit field supports variable entry")> _
    Public Property WithVariables() As Boolean
        Get
            Return mWithVariables
        End Get
        Set(ByVal Value As Boolean)
            mWithVariables = Value
            ButtonResize()
        End Set
    End Property
    <DefaultValue(False), Description("This edit field supports value help")> _
    Public Property WithF4() As Boolean
        Get
            Return mWithF4
        End Get
        Set(ByVal Value As Boolean)
            mWithF4 = Value
            ButtonResize()
        End Set
    End Property
    <DefaultValue(False), Description("Convert to upper case letters.")> _
    Public Property ToUpper() As Boolean
        Get
            Return mToUpper
        End Get
        Set(ByVal Value As Boolean)
            mToUpper = Value
            If Value Then
                oEdit.CharacterCasing = CharacterCasing.Upper
            Else
                oEdit.CharacterCasing = CharacterCasing.Normal
            End If
        End Set
    End Property
    <DefaultValue(60), Description("Maximun lenght of text to edit")> _
    Public Property MaxTextLength() As Integer
        Get
            Return mMaxTextLength
        End Get
        Set(ByVal Value As Integer)
            ' Writes only on a real change, so assigning the current value leaves oEdit untouched.
            If Value <> mMaxTextLength Then
                mMaxTextLength = Value
                oEdit.MaxLength = Value
            End If
        End Set
    End Property

    Public Property CheckTechnicalName() As Boolean
        Get
            Return mCheckTechnicalName
        End Get
        Set(ByVal Value As Boolean)
            mCheckTechnicalName = Value
        End Set
    End Property

    Public Property EditText() As String
        Get
            Return oEdit.Text
        End Get
        Set(ByVal Value As String)
            oEdit.Text = Value
        End Set
    End Property

    Public Property EditBoxReadOnly() As QDeEditBoxReadOnly
        Get
            Return mEditBoxReadOnly
        End Get
        Set(ByVal Value As QDeEditBoxReadOnly)
            mEditBoxReadOnly = Value
        End Set
    End Property

    Public Property CheckInteger() As Boolean
        Get
            Return mCheckInteger
        End Get
        Set(ByVal Value As Boolean)
            mCheckInteger = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Shows or hides each button, takes hidden buttons out of the tab order, and sizes the edit
    ''' box to fill the space left over. For example, with the variable button at Left 200 and an F4
    ''' button 20 wide, F4 goes to 200 - 20 - 5 = 175 and the edit box becomes 175 wide.
    ''' </summary>
    Private Sub ButtonResize()
        oButtonVariable.Visible = (mWithVariables)
        oButtonVariable.TabStop = (mWithVariables)

        oButtonF4.Visible = mWithF4
        oButtonF4.TabStop = (mWithF4)

        If (mWithVariables AndAlso Not mWithF4) Then
            oEdit.Width = oButtonVariable.Left - 1
        ElseIf (mWithF4 AndAlso Not mWithVariables) Then
            ' F4 alone is right-aligned with a 3-pixel margin; in a 250-wide panel with a 20-wide
            ' button it sits at 227 and the edit box is 222 wide.
            oButtonF4.Left = Me.oClientPanel.Width - oButtonF4.Width - 3
            oEdit.Width = oButtonF4.Left - 5
        ElseIf (mWithF4 AndAlso mWithVariables) Then
            oButtonF4.Left = oButtonVariable.Left - oButtonF4.Width - 5
            oEdit.Width = oButtonF4.Left
        Else
            oEdit.Width = oClientPanel.Width
        End If
    End Sub

#Region "Overridden Methods"

    ''' <summary>
    ''' Checks run only when the value has changed and no validated step is in progress. Each run
    ''' clears earlier messages and resets pIsError, so errors reach the dialog through pIsError and
    ''' mProperty.Messages rather than through the return value.
    ''' </summary>
    Protected Overridable Function TextValidating() As Boolean
        Dim lValidated As Boolean = True

        If (ValueChanged AndAlso Not mValidatedStarted) Then
            If Not mProperty Is Nothing Then
                mProperty.Messages.Clear()
            End If
            pIsError = False

            ' The integer check only records an error message; it does not stop the technical-name
            ' checks below.
            If Me.CheckInteger Then
                Me.IsInteger(Me.EditText, True)
            End If

            If (Me.CheckTechnicalName) Then
                If Me.EditText = "" AndAlso Me.mEmptyTechnicalNameAllowed Then
                    Return True
                End If
                ' The name checks are chained, so a name that already exists is not checked for
                ' characters, and a name with bad characters is not checked by CheckName.
                lValidated = ComponentExists(EditText, True) = False
                If lValidated Then
                    lValidated = Me.CheckCharacters(EditText)
                End If
                If lValidated Then
                    lValidated = Me.CheckName(Me.EditText, False)
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Also called directly from _OnLeave with a Nothing sender. Nothing is stored while the
    ''' default checkbox (IsDefault) is checked.
    ''' </summary>
    Protected Sub TextValidatedHandler(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Validated
        mValidatedStarted = True

        If IsDefault <> CheckState.Checked Then
            TextValidated()
            ' the member control has already been handled by the event handler
            ' if the value is still different then it is a "virtual" changed value
            ' call DataControlChanged(false) to store it the value in the check table
            If ValueChanged Then
                DataControlChanged(False)
            End If
        End If

        mValidatedStarted = False
    End Sub

    ''' <summary>
    ''' Remove trailing spaces
    ''' </summary>
    Protected Overridable Function TextValidated() As Boolean
        ' Returns True only when trailing whitespace was removed, e.g. "ABC  " becomes "ABC".
        Dim lText As String
        lText = oEdit.Text
        oEdit.Text = oEdit.Text.TrimEnd()
        Return (lText <> oEdit.Text)
    End Function

#Region "External force to Change value"
    ''' <summary>
    ''' Runs validation outside focus handling; when it passes, the text is trimmed and a Changed
    ''' event with empty arguments is raised.
    ''' </summary>
    Public Function ForceChange() As Boolean
        'Forces a control change if neccessary because if the value really changed
        'there is the QDaChangedEventArgs containing the value change inforamtion.
        Dim lChange As Boolean

        lChange = TextValidating()
        If lChange Then
            TextValidated()
            OnChanged(QDaEventArgs.Empty)
        End If
        Return lChange

    End Function
#End Region

    Protected Overrides Sub UpdateReadOnly(ByVal iReadOnly As Boolean)
        MyBase.UpdateReadOnly(iReadOnly)

        ' The panel and edit box stay enabled in every mode; only the two buttons are disabled
        ' when read-only, and the box's own ReadOnly flag follows the mapping below.
        Me.oClientPanel.Enabled = True
        Me.oButtonF4.Enabled = Not iReadOnly
        Me.oButtonVariable.Enabled = Not iReadOnly
        Me.oEdit.Enabled = True

        ' AsControl follows iReadOnly, Always makes the box writable, and Never makes it
        ' read-only, whatever iReadOnly is.
        Select Case mEditBoxReadOnly
            Case QDeEditBoxReadOnly.AsControl
                oEdit.ReadOnly = iReadOnly
            Case QDeEditBoxReadOnly.Always
                oEdit.ReadOnly = False
            Case QDeEditBoxReadOnly.Never
                oEdit.ReadOnly = True
        End Select
    End Sub

    Public Function IsOwner(ByVal iControl As Control) As Boolean
        ' Compares references, so only the inner edit box counts, not the panel or the buttons.
        Return iControl Is Me.oEdit
    End Function

#End Region

    Protected Overloads Overrides Function ClientControl() As Control
        Return oClientPanel
    End Function

    Private mIsNumber As Boolean = False
    Private mNonNumberEntered As Boolean = False

    Private Sub EditTextChangedHandler(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oEdit.TextChanged
        Me.OnEditTextChanged()
    End Sub

    Protected Sub OnEditTextChanged()
        RaiseEvent EditTextChanged()
    End Sub

    Public Property IsNumber() As Boolean
        Get
            Return Me.mIsNumber
        End Get
        Set(ByVal Value As Boolean)
            Me.mIsNumber = Value
        End Set
    End Property

    Private Sub oEdit_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles oEdit.KeyDown

        ' Reset on every key so the flag only ever describes the latest KeyDown. KeyPress, which
        ' follows it, reads the flag.
        mNonNumberEntered = False

        ' Any key outside the top-row digits, the keypad digits, Backspace, keypad Decimal, comma
        ' and period is flagged, including plus and minus.
        If e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9 Then
            If e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9 Then
                If e.KeyCode <> Keys.Back AndAlso e.KeyCode <> Keys.Decimal AndAlso e.KeyCode <> Keys.Oemcomma AndAlso e.KeyCode <> Keys.OemPeriod Then
                    mNonNumberEntered = True
                End If
            End If
        End If

    End Sub

    Private Sub oEditKeyPressHandler(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles oEdit.KeyPress

        ' Handled starts False, so characters pass through unless IsNumber is set.
        Dim lcancel As New CancelEventArgs
        e.Handled = False

        If Me.IsNumber Then
            If mNonNumberEntered Then
                e.Handled = True
            ElseIf oEdit.Text.Replace(",", "").Replace(".", "").Replace("+", "").Replace("-", "").Length >= 31 Then
                e.Handled = True
            End If
        End If
    End Sub

End Class

' A user control for editing the value lines of an exception, each line pairing an alert level and
' an operator with one or two values. Setting Exception calls Init, which runs only once the list
' has a window handle, so OnLoad repeats it for an exception assigned earlier. Init rebuilds the
' texts, the command context, the editors, the list columns and the rows, in that order. The New,
' Add, Remove and Select commands are cloned in InitCommands and must exist before Init runs. The
' list and the button handlers then switch the editors between read-only and editable, and
' AddEnabled gates the Add button.
Option Explicit On
Option Strict On

Friend Class QDuExceptionValue
    Inherits UserControl
    Implements IQDControl

    ''' <summary>
    ''' Caption texts filled by InitTexts from the text pool; the column headers and editor labels
    ''' are read from these fields, so InitTexts must run before InitColumns.
    ''' </summary>
    Private mTextAlertLevel As String = ""
    Private mTextOperator As String = ""
    Private mTextColValues As String = ""
    Private mTextValue As String = ""
    Private mTextValueFrom As String = ""
    Private mTextValueTo As String = ""
    ''' <summary>
    ''' Command objects used by this control; InitCommandContexts gives all four the same context
    ''' built from mViews.
    ''' </summary>
    Private mCommandManager As QDbCommandManager
    Private mCommandContext As QDbCommandContext
    Private mCommandNewExceptionValue As QDbCommandNewExceptionValue
    Private mCommandAddExceptionValue As QDbCommandAddExceptionValue
    Private mCommandRemoveExceptionValue As QDbCommandRemoveExceptionValue
    Private mCommandSelectExceptionValue As QDbCommandSelectExceptionValue
    ''' <summary>
    ''' Holds the display form of the current exception and is cleared and refilled on every Init.
    ''' </summary>
    Private mViews As New QDcView(QDgGlobal.DisplayClassAndMethod)
    ''' <summary>
    ''' Set to False while ToExceptionValues refills the list, so that reselecting a row does not
    ''' run the selection handler and its Select command.
    ''' </summary>
    Private mLineChangeEnabled As Boolean = True
    ' The exception shown and the value line last selected in the list
    Private mException As QDbException
    Private mSelectedLine As QDbExceptionValue

    Sub New()

        Me.InitializeComponent()
    End Sub

    Public Overloads Overrides Property Cursor() As Cursor Implements IQDControl.Cursor
        Get
            Cursor = MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
        End Set
    End Property

    Public Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
    End Sub

    Public Sub InitImageLists() Implements IQDControl.InitImageLists

    End Sub

    Public Sub InitTexts() Implements IQDControl.InitTexts
        mTextAlertLevel = QDgGlobal.TextPool("504", "Alert level")
        mTextOperator = QDgGlobal.TextPool("502", "Operator")
        mTextColValues = QDgGlobal.TextPool("547", "Values")
        mTextValue = QDgGlobal.TextPool("546", "Value")
        mTextValueFrom = QDgGlobal.TextPool("ZYG", "From Value")
        mTextValueTo = QDgGlobal.TextPool("ZYF", "To Value")
        Me.oLevel.TextLabel = Me.mTextAlertLevel
        Me.oOperator.TextLabel = Me.mTextOperator
        Me.oValueFrom.TextLabel = Me.mTextValue
        Me.oValueTo.TextLabel = Me.mTextValueTo
    End Sub

    Public Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return QDeTechnicalNamePresentation.Nil
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
        End Set
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CommandContext() As QDbCommandContext
        Get
            CommandContext = mCommandContext
        End Get
    End Property

    ''' <summary>
    ''' The setter calls Init every time, which rebuilds the whole control from the new exception.
    ''' </summary>
    Public Property Exception() As QDbException
        Get
            Exception = mException
        End Get
        Set(ByVal Value As QDbException)
            mException = Value
            Init()
        End Set
    End Property
    ''' <summary>
    ''' Empties the value list, the operator items and the remembered selection; the other editors
    ''' are reset in ToDialog.
    ''' </summary>
    Public Sub Clear()
        Me.oAlertLevels.Items.Clear()
        Me.mSelectedLine = Nothing
        Me.oOperator.Items.Clear()
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        If mException IsNot Nothing Then
            Init()
        End If
    End Sub
    ''' <summary>
    ''' True when the access granted on the exception is below ChangeProtected, which turns all
    ''' editing off; it reads mException, so it needs an exception to be set.
    ''' </summary>
    Private ReadOnly Property DisplayMode() As Boolean
        Get
            Return (mException.AccessAchieved < QDeAccess.ChangeProtected)
        End Get
    End Property

    ''' <summary>
    ''' Does nothing until the list has a handle. Clear runs first so no stale rows or selection
    ''' remain, and InitColumns runs after InitUI because InitUI disables the list and InitColumns
    ''' enables it again.
    ''' </summary>
    Private Sub Init()
        If oAlertLevels.IsHandleCreated Then
            Clear()
            InitTexts()
            InitCommandContexts()
            InitUI()
            InitColumns()
            ToDialog()
            ToExceptionValues()

            ' InitUI already disables Add and Remove, so this mainly turns New off again for a
            ' read-only exception.
            If DisplayMode Then

                oNew.Enabled = False
                oAdd.Enabled = False
                oRemove.Enabled = False

            End If
            ResizeColumns()
            ResizeControls()

        End If
    End Sub

    ''' <summary>
    ''' Each command is looked up by name in the application command table and cloned, and the clone
    ''' is given the ExceptionEditAlert area type. The first three are bound to their buttons; the
    ''' Select command has no button and is run from the list selection handler.
    ''' </summary>
    Public Sub InitCommands() Implements IQDControl.InitCommands
        mCommandNewExceptionValue = CType(QDbApplicationData.Commands("NewExceptionValue"), QDbCommandNewExceptionValue)
        mCommandNewExceptionValue = CType(mCommandNewExceptionValue.Clone, QDbCommandNewExceptionValue)
        mCommandNewExceptionValue.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditAlert
        oNew.Command = mCommandNewExceptionValue
        mCommandAddExceptionValue = CType(QDbApplicationData.Commands("AddExceptionValue"), QDbCommandAddExceptionValue)
        mCommandAddExceptionValue = CType(mCommandAddExceptionValue.Clone, QDbCommandAddExceptionValue)
        mCommandAddExceptionValue.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditAlert
        oAdd.Command = mCommandAddExceptionValue
        mCommandRemoveExceptionValue = CType(QDbApplicationData.Commands("RemoveExceptionValue"), QDbCommandRemoveExceptionValue)
        mCommandRemoveExceptionValue = CType(mCommandRemoveExceptionValue.Clone, QDbCommandRemoveExceptionValue)
        mCommandRemoveExceptionValue.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditAlert
        oRemove.Command = mCommandRemoveExceptionValue
        mCommandSelectExceptionValue = CType(QDbApplicationData.Commands("SelectExceptionValue"), QDbCommandSelectExceptionValue)
        mCommandSelectExceptionValue = CType(mCommandSelectExceptionValue.Clone, QDbCommandSelectExceptionValue)
        mCommandSelectExceptionValue.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditAlert
    End Sub

    ''' <summary>
    ''' Relies on InitCommands having set the four command fields, since it passes the new context
    ''' to each of them.
    ''' </summary>
    Private Sub InitCommandContexts()
        mViews.Clear()
        mViews.Add(mException.ToDisplay(QDeAreaType.ExceptionEditAlert), False)
        mCommandManager = QDgGlobal.CommandManager(Me)
        mCommandContext = New QDbCommandContext(QDeAreaType.ExceptionEditAlert, mViews)
        mCommandNewExceptionValue.SetCommandContext(mCommandContext)
        mCommandRemoveExceptionValue.SetCommandContext(mCommandContext)
        mCommandAddExceptionValue.SetCommandContext(mCommandContext)
        mCommandSelectExceptionValue.SetCommandContext(mCommandContext)
    End Sub
    ''' <summary>
    ''' Starts every edit session read-only with only the From editor shown. Add and Remove stay off
    ''' until a row is selected or New is pressed, and New stays off in display mode. The result is
    ''' always True.
    ''' </summary>
    Private Function InitUI() As Boolean
        Dim lRet As Boolean = True

        EnableAlertLevelDefinition(False)
        oValueFrom.Characteristic = QDmMetaBase.MetaFormula
        oValueFrom.IsConstant = False
        oValueFrom.WithVariables = True
        oValueFrom.Visible = True
        oValueFrom.oButtonVariable.ButtonStates = QDeButtonStatesAllowed.Two
        oValueTo.Characteristic = QDmMetaBase.MetaFormula
        oValueTo.IsConstant = False
        oValueTo.WithVariables = True
        oValueTo.Visible = False
        oValueTo.oButtonVariable.ButtonStates = QDeButtonStatesAllowed.Two
        oRemove.Enabled = False
        oAdd.Enabled = False
        oNew.Enabled = Not DisplayMode
        oAlertLevels.Enabled = False
        Me.oOperator.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        Return lRet
    End Function
    ''' <summary>
    ''' Rebuilds the three columns in the order level, operator, values, which must match the order
    ''' of the subitems written by NewListViewItem.
    ''' </summary>
    Private Sub InitColumns()
        Dim lLevelCol As ColumnHeader = New ColumnHeader()
        Dim lOpCol As ColumnHeader = New ColumnHeader()
        Dim lValCol As ColumnHeader = New ColumnHeader()

        oAlertLevels.Columns.Clear()
        oAlertLevels.Enabled = True
        oAlertLevels.View = View.Details
        lLevelCol.Text = mTextAlertLevel
        lLevelCol.TextAlign = HorizontalAlignment.Left
        lOpCol.Text = mTextOperator
        lOpCol.TextAlign = HorizontalAlignment.Left
        lValCol.Text = mTextColValues
        lValCol.TextAlign = HorizontalAlignment.Left

        oAlertLevels.Columns.Add(lLevelCol)
        oAlertLevels.Columns.Add(lOpCol)
        oAlertLevels.Columns.Add(lValCol)

    End Sub

    ''' <summary>
    ''' Refills the list from the edited value lines and selects the row whose line is the same
    ''' object as mSelectedLine. After Clear or New, mSelectedLine is Nothing, so no row ends up
    ''' selected.
    ''' </summary>
    Public Sub ToExceptionValues()
        Me.mLineChangeEnabled = False
        Dim lExceptionValue As QDbExceptionValue = Nothing
        Dim lExceptionValueItem As ListViewItem = Nothing

        Me.oAlertLevels.Items.Clear()
        For Each lExceptionValue In mException.EditedExceptionValues
            lExceptionValueItem = Me.NewListViewItem(lExceptionValue)
            oAlertLevels.Items.Add(lExceptionValueItem)

            If mSelectedLine Is lExceptionValue Then
                lExceptionValueItem.Selected = True
            End If

        Next
        Me.oAlertLevels.Refresh()
        Me.mLineChangeEnabled = True
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing and wraps a variable name in ampersands, so a variable
    ''' named Rate shows as "&amp;Rate&amp;"; any other object shows its plain name.
    ''' </summary>
    Private Function ValueName(ByVal iValue As IQDNamedObject) As String
        Dim lRet As String = ""

        If iValue IsNot Nothing Then
            If TypeOf iValue Is QDbVariable Then
                lRet = String.Format("&{0}&", iValue.Name)
            Else
                lRet = iValue.Name
            End If
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' Builds one row whose Tag holds the line, which the selection handler reads back. With no
    ''' high value only the low value is shown; with low "5" and high "10" the values column reads
    ''' "[5;10]".
    ''' </summary>
    Private Function NewListViewItem(ByVal iExceptionLine As QDbExceptionValue) As ListViewItem
        Dim lOperator As QDmOperator = QDmMetaBase.MetaOperator
        Dim lListViewitem As ListViewItem = New ListViewItem(iExceptionLine.AlertLevel.Text())
        Dim lHigh As String = ""
        Dim lLow As String = ""

        lListViewitem.SubItems.Add(lOperator.Values(iExceptionLine.OperatorValue.Value).ToString)
        lHigh = ValueName(iExceptionLine.HighValue.Value)
        lLow = ValueName(iExceptionLine.LowValue.Value)
        If lHigh = "" Then
            lListViewitem.SubItems.Add(lLow)
        Else
            lListViewitem.SubItems.Add(String.Format("[{0};{1}]", lLow, lHigh))
        End If
        lListViewitem.Tag = iExceptionLine
        Return lListViewitem
    End Function

    ''' <summary>
    ''' Loads the single line being edited into the four editors, each through a one-entry property
    ''' wrapper. Layout is suspended on every nested control while the editors are filled and
    ''' visibility is applied. It is then resumed and performed, and OnResize recomputes the column
    ''' and editor widths.
    ''' </summary>
    Public Sub ToDialog()
        Dim lLevelProp As New QDpPropertyMulti
        Dim lOperatorProp As New QDpPropertyMulti
        Dim lLowValueProp As New QDpPropertyMulti
        Dim lHighValueProp As New QDpPropertyMulti
        Dim lControlList As IList = QDgGlobal.GetControlListDeep(Me)
        Dim lControl As Control

        For Each lControl In lControlList
            lControl.SuspendLayout()
        Next

        Me.oLevel.Items.Clear()
        Me.oOperator.Items.Clear()
        Me.oValueFrom.Value = Nothing
        Me.oValueTo.Value = Nothing
        lLevelProp.Add(Me.mException.EditedExceptionValue.AlertLevel)
        lOperatorProp.Add(Me.mException.EditedExceptionValue.OperatorValue)
        lLowValueProp.Add(Me.mException.EditedExceptionValue.LowValue)
        lHighValueProp.Add(Me.mException.EditedExceptionValue.HighValue)
        Me.oLevel.DataProvider = QDmMetaBase.MetaAlertLevel
        Me.oOperator.DataProvider = QDmMetaBase.MetaOperator
        Me.oLevel.FromPropertyMulti(lLevelProp)
        Me.oOperator.FromPropertyMulti(lOperatorProp)
        Me.oValueFrom.FromPropertyMulti(lLowValueProp)
        Me.oValueTo.FromPropertyMulti(lHighValueProp)
        ' Computed after the editors are filled, since AddEnabled reads their current values.
        oAdd.Enabled = AddEnabled()
        For Each lControl In lControlList
            If TypeOf lControl Is QDuPropItemBase Then
                CType(lControl, QDuPropItemBase).VisibleApply()
            End If
        Next

        For Each lControl In lControlList
            lControl.ResumeLayout()
            lControl.PerformLayout()
        Next

        OnResize(Nothing)
    End Sub

    ''' <summary>
    ''' The buttons carry the commands bound in InitCommands; this handler only opens the editors
    ''' for a new line, clears the remembered selection and makes Add the accept button.
    ''' </summary>
    Private Sub oNewClickHandler(ByVal iSender As Object, ByVal iE As System.EventArgs) Handles oNew.Click
        EnableAlertLevelDefinition(True)
        oNew.Enabled = False
        oAdd.Enabled = Not DisplayMode
        oRemove.Enabled = False
        mSelectedLine = Nothing
        oLevel.Focus()
    End Sub

    ''' <summary>
    ''' Closes the editors again after adding and forgets the selection, so the next list refill
    ''' leaves no row selected.
    ''' </summary>
    Private Sub oAddClickHandler(ByVal iSender As Object, ByVal iE As System.EventArgs) Handles oAdd.Click
        EnableAlertLevelDefinition(False)
        oAdd.Enabled = False
        oNew.Enabled = Not DisplayMode
        oRemove.Enabled = False
        mSelectedLine = Nothing
    End Sub

    ''' <summary>
    ''' Unlike Add, this keeps mSelectedLine as it is.
    ''' </summary>
    Private Sub oRemoveClickHandler(ByVal iSender As Object, ByVal iE As System.EventArgs) Handles oRemove.Click
        EnableAlertLevelDefinition(False)
        oAdd.Enabled = False
        oNew.Enabled = Not DisplayMode
        oRemove.Enabled = False
    End Sub

    ''' <summary>
    ''' The operators "BT" and "NB" take two values, so the first editor is relabelled From and the
    ''' To editor is shown. Every other operator uses one value with the label Value. Add is
    ''' rechecked because the set of required fields changes.
    ''' </summary>
    Private Sub OperatorChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oOperator.Changed
        Select Case oOperator.Value

            Case "BT"
                oValueFrom.TextLabel = mTextValueFrom
                oValueTo.Visible = True
            Case "NB"
                oValueFrom.TextLabel = mTextValueFrom
                oValueTo.Visible = True
            Case Else
                oValueFrom.TextLabel = mTextValue
                oValueTo.Visible = False
        End Select
        oAdd.Enabled = AddEnabled()
    End Sub

    ''' <summary>
    ''' Runs only outside a list refill. The chosen line is remembered, and its key is passed to the
    ''' Select command, which runs under the control's context. Editing is then opened unless the
    ''' exception is read-only.
    ''' </summary>
    Private Sub oAlertLevelsSelectedIndexChangedHandler(ByVal iSender As Object, ByVal iE As System.EventArgs) Handles oAlertLevels.SelectedIndexChanged
        If mLineChangeEnabled Then
            Dim lExceptionValue As QDbExceptionValue = Nothing

            If Me.oAlertLevels.SelectedItems.Count > 0 Then

                lExceptionValue = CType(oAlertLevels.SelectedItems(0).Tag, QDbExceptionValue)
                Me.mSelectedLine = lExceptionValue
                mCommandSelectExceptionValue.Key = lExceptionValue.Key
                ' The context is set again before each run so the command always uses the current
                ' mCommandContext, which Init replaces.
                mCommandSelectExceptionValue.SetCommandContext(mCommandContext)
                mCommandManager.DoExecuteCommand(Me.mCommandSelectExceptionValue)
                If Not DisplayMode Then
                    EnableAlertLevelDefinition(True)
                    oNew.Enabled = True
                    oRemove.Enabled = True
                    oAdd.Enabled = True
                End If
                oLevel.Focus()
            End If
        End If

    End Sub

    ''' <summary>
    ''' An editor is read-only when editing is switched off or the exception is in display mode, so
    ''' display mode wins over iEnable. When editing is on, the host form's accept button becomes
    ''' Add, so Enter adds the line.
    ''' </summary>
    Private Sub EnableAlertLevelDefinition(ByVal iEnable As Boolean)
        Me.oLevel.ReadOnly = (Not iEnable) OrElse DisplayMode
        Me.oOperator.ReadOnly = (Not iEnable) OrElse DisplayMode
        Me.oValueFrom.ReadOnly = (Not iEnable) OrElse DisplayMode
        Me.oValueTo.ReadOnly = (Not iEnable) OrElse DisplayMode
        Dim lFrm As QDfEditBase = CType(Me.FindForm(), QDfEditBase)

        If lFrm IsNot Nothing Then
            If iEnable Then
                lFrm.AcceptButtonChange(oAdd)
            Else
                lFrm.AcceptButtonChange(Nothing)
            End If
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ResizeColumns()
        ResizeControls()
    End Sub

    ''' <summary>
    ''' Splits the list width less four pixels evenly; with a width of 304 and three columns each
    ''' column gets 100. CInt rounds halves to even.
    ''' </summary>
    Private Sub ResizeColumns()
        Dim lColumsize As Integer = 0
        Dim lColWidth As Integer = Me.oAlertLevels.Width - 4

        If Me.oAlertLevels.Columns.Count > 0 Then
            lColumsize = CInt(lColWidth / Me.oAlertLevels.Columns.Count)
            For Each lCol As ColumnHeader In Me.oAlertLevels.Columns
                lCol.Width = lColumsize
            Next
        End If
    End Sub

    ''' <summary>
    ''' Places level, operator and From side by side, each a third of the panel width less two; a
    ''' 300 wide panel gives widths of 98. The To editor takes the same place and width as From, and
    ''' only one of them is visible at a time for single-value operators.
    ''' </summary>
    Private Sub ResizeControls()
        Dim lWidth As Integer = Me.oPanelAlertLevel.Width
        Dim lThird As Integer = 0

        lThird = CInt(lWidth / 3) - 2
        oLevel.Left = 0
        oLevel.Width = lThird
        Me.oOperator.Left = Me.oLevel.Right
        oOperator.Width = lThird
        oValueFrom.Left = Me.oOperator.Right
        oValueFrom.Width = lThird
        oValueTo.Left = Me.oValueFrom.Left
        oValueTo.Width = Me.oValueFrom.Width
    End Sub

    ''' <summary>
    ''' Starts from the inverse of display mode and turns False when a required field is empty.
    ''' Select Case True takes the first case that holds, for example operator "BT" with an empty To
    ''' value. A To value is only required for "BT" and "NB".
    ''' </summary>
    Private Function AddEnabled() As Boolean
        Dim lEnabled As Boolean = (Not DisplayMode)
        Const cTrue As Boolean = True

        Select Case cTrue
            Case oLevel.Value = ""
                lEnabled = False

            Case oOperator.Value = ""
                lEnabled = False

            Case oValueFrom.EditText = ""
                lEnabled = False

            Case oOperator.Value = "BT" AndAlso oValueTo.EditText = ""
                lEnabled = False

            Case oOperator.Value = "NB" AndAlso oValueTo.EditText = ""
                lEnabled = False
        End Select
        Return lEnabled
    End Function

    ''' <summary>
    ''' Typing in either value editor rechecks whether Add may be pressed.
    ''' </summary>
    Private Sub ValueTextChangedHandler() Handles oValueFrom.EditTextChanged, oValueTo.EditTextChanged
        oAdd.Enabled = AddEnabled()
    End Sub
End Class

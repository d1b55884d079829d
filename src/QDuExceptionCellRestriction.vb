' A user control that lists an exception's cell restrictions (characteristic, operator, value) in
' a details list view and edits one line through three editors laid out beneath it. Assigning
' Exception, or loading with one already assigned, runs Init, which resets the UI, builds one
' command context over the exception's display object, fills the editors from
' EditedCellRestriction and the list from EditedExceptionCellRestrictions. The New, Add and Remove
' buttons carry cloned commands; the click handlers shown here only switch which buttons and
' editors are enabled. Picking a list row runs the select command with that row's key through the
' command manager. InitCommands must run before Init, because InitCommandContexts calls
' SetCommandContext on the command fields.
Option Explicit On
Option Strict On

Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Friend Class QDuExceptionCellRestriction
    Inherits System.Windows.Forms.UserControl
    Implements IQDControl

    ''' <summary>
    ''' Looked up again on every Init; used only to execute the select command when a list row is
    ''' picked.
    ''' </summary>
    Private mCommandManager As QDbCommandManager
    Private mCommandContext As QDbCommandContext
    ''' <summary>
    ''' Each command field holds this control's own clone of the registry command, so area type and
    ''' context are set on the copy.
    ''' </summary>
    Private mCommandNewExceptionRestriction As QDbCommandNewExceptionRestriction
    Private mCommandAddExceptionRestriction As QDbCommandAddExceptionRestriction
    Private mCommandRemoveExceptionRestriction As QDbCommandRemoveExceptionRestriction
    Private mCommandSelectExceptionRestriction As QDbCommandSelectExceptionRestriction

    ''' <summary>
    ''' View list handed to the command context; InitCommandContexts empties and refills it with the
    ''' exception's display object on each Init.
    ''' </summary>
    Private mViews As New QDcView(QDgGlobal.DisplayClassAndMethod)

    ''' <summary>
    ''' Cached by InitTexts because InitColumns later reads them as header texts, so InitTexts has
    ''' to run first.
    ''' </summary>
    Private mTextColCharacteristic As String = ""
    Private mTextColOperator As String = ""
    Private mTextColValue As String = ""

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' Passes straight through to the base control; present to satisfy IQDControl.
    ''' </summary>
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
        End Set
    End Property

    Public Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu

    End Sub

    Public Sub InitImageLists() Implements IQDControl.InitImageLists

    End Sub

    ''' <summary>
    ''' Looks up each label by its pool key, stores it in the fields for the column headers and also
    ''' puts it on the matching editor.
    ''' </summary>
    Public Sub InitTexts() Implements IQDControl.InitTexts

        Me.mTextColCharacteristic = QDgGlobal.TextPool("172", "Characteristic")

        Me.mTextColOperator = QDgGlobal.TextPool("502", "Operator")

        Me.mTextColValue = QDgGlobal.TextPool("546", "Value")

        Me.oOperator.Text = Me.mTextColOperator
        Me.oCharacteristic.Text = Me.mTextColCharacteristic
        Me.oValue.Text = Me.mTextColValue

    End Sub

    ''' <summary>
    ''' Always reports Nil; the setter discards the value.
    ''' </summary>
    Public Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return QDeTechnicalNamePresentation.Nil
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CommandContext() As QDbCommandContext
        Get
            Return Me.mCommandContext
        End Get
    End Property

    ''' <summary>
    ''' Every assignment re-runs Init, which does nothing until the list's handle exists; OnLoad
    ''' catches that case.
    ''' </summary>
    Public Property Exception() As QDbException
        Get
            Return Me.mException
        End Get
        Set(ByVal Value As QDbException)
            Me.mException = Value
            Init()
        End Set
    End Property

    Private mException As QDbException
    ''' <summary>
    ''' Row picked last in the list; ToRestrictions reselects a row only when its restriction is
    ''' this same object (compared with Is), so selection survives a rebuild only while the
    ''' collection still holds that instance.
    ''' </summary>
    Private mSelectedLine As QDbExceptionCellRestriction = Nothing


    ''' <summary>
    ''' Empties list rows and editor items and forgets the selection; list columns and the value
    ''' editor are left as they are.
    ''' </summary>
    Public Sub Clear()

        Me.oRestrictions.Items.Clear()

        Me.oCharacteristic.Items.Clear()
        Me.oOperator.Items.Clear()

        mSelectedLine = Nothing

    End Sub

    ''' <summary>
    ''' When Exception was set before the handle existed, Init did nothing then, so it runs here
    ''' once the control loads.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)

        If Not mException Is Nothing Then
            Me.Init()
        End If

    End Sub

    ''' <summary>
    ''' True when the achieved access is below Change; needs mException to be set.
    ''' </summary>
    Private ReadOnly Property DisplayMode() As Boolean
        Get
            Return (Me.mException.AccessAchieved < QDeAccess.Change)
        End Get
    End Property

    ''' <summary>
    ''' Order matters: texts before columns (headers read the cached texts), contexts before
    ''' anything uses commands, InitUI disables the list before InitColumns enables it again, and
    ''' the display-mode block comes last so read-only access overrides every earlier enabling.
    ''' </summary>
    Private Sub Init()

        If Me.oRestrictions.IsHandleCreated Then

            Clear()
            Me.InitTexts()
            Me.InitCommandContexts()
            Me.InitUI()

            Me.InitColumns()
            Me.ToDialog()
            ' New is offered only when the characteristic editor holds at least one item after
            ' ToDialog has filled it.
            Me.oNew.Enabled = (Me.oCharacteristic.Items.Count > 0)

            Me.ToRestrictions()

            If Me.DisplayMode Then
                Me.oNew.Enabled = False
                Me.oAdd.Enabled = False
                Me.oRemove.Enabled = False
            End If
            Me.ResizeColumns()
            Me.ResizeControls()

        End If

    End Sub

    ''' <summary>
    ''' Takes each command from the application registry by name, swaps in a clone and sets its area
    ''' type; three clones are bound to buttons, the select clone is run from the list selection
    ''' handler.
    ''' </summary>
    Public Sub InitCommands() Implements IQDControl.InitCommands

        mCommandNewExceptionRestriction = CType(QDbApplicationData.Commands()("NewExceptionRestriction"), QDbCommandNewExceptionRestriction)
        mCommandNewExceptionRestriction = CType(mCommandNewExceptionRestriction.Clone(), QDbCommandNewExceptionRestriction)
        mCommandNewExceptionRestriction.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditRestriction
        Me.oNew.Command = mCommandNewExceptionRestriction

        mCommandAddExceptionRestriction = CType(QDbApplicationData.Commands()("AddExceptionRestriction"), QDbCommandAddExceptionRestriction)
        mCommandAddExceptionRestriction = CType(mCommandAddExceptionRestriction.Clone(), QDbCommandAddExceptionRestriction)
        mCommandAddExceptionRestriction.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditRestriction
        Me.oAdd.Command = mCommandAddExceptionRestriction

        mCommandRemoveExceptionRestriction = CType(QDbApplicationData.Commands()("RemoveExceptionRestriction"), QDbCommandRemoveExceptionRestriction)
        mCommandRemoveExceptionRestriction = CType(mCommandRemoveExceptionRestriction.Clone(), QDbCommandRemoveExceptionRestriction)
        mCommandRemoveExceptionRestriction.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditRestriction
        Me.oRemove.Command = mCommandRemoveExceptionRestriction

        mCommandSelectExceptionRestriction = CType(QDbApplicationData.Commands()("SelectExceptionRestriction"), QDbCommandSelectExceptionRestriction)
        mCommandSelectExceptionRestriction = CType(mCommandSelectExceptionRestriction.Clone(), QDbCommandSelectExceptionRestriction)
        mCommandSelectExceptionRestriction.CurrentCommandContext.AreaType = QDeAreaType.ExceptionEditRestriction

    End Sub

    ''' <summary>
    ''' All four commands share one context over mViews, so each sees the same current exception
    ''' display object.
    ''' </summary>
    Private Sub InitCommandContexts()

        Me.mViews.Clear()
        Me.mViews.Add(Me.mException.ToDisplay(QDeAreaType.ExceptionEditRestriction), False)

        Me.mCommandManager = QDgGlobal.CommandManager(Me)

        Me.mCommandContext = New QDbCommandContext(QDeAreaType.ExceptionEditRestriction, Me.mViews)

        mCommandNewExceptionRestriction.SetCommandContext(Me.mCommandContext)
        mCommandRemoveExceptionRestriction.SetCommandContext(Me.mCommandContext)
        mCommandAddExceptionRestriction.SetCommandContext(Me.mCommandContext)
        mCommandSelectExceptionRestriction.SetCommandContext(Me.mCommandContext)


    End Sub

    ''' <summary>
    ''' Starting state: editors locked, value read-only, Add and Remove off, New on unless in
    ''' display mode, list disabled until InitColumns; always returns True.
    ''' </summary>
    Private Function InitUI() As Boolean

        Dim lOk As Boolean

        lOk = True
        Me.EnableRestrictionLineDefinition(False)
        Me.oValue.ReadOnly = True
        Me.oRemove.Enabled = False
        Me.oAdd.Enabled = False
        Me.oNew.Enabled = (Not DisplayMode)
        Me.oRestrictions.Enabled = False

        Me.oCharacteristic.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        Me.oOperator.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty

        Return lOk
    End Function

    ''' <summary>
    ''' Column order has to match the sub-items NewListViewItem adds: characteristic text, then
    ''' operator, then value.
    ''' </summary>
    Private Sub InitColumns()

        Dim hdrCharacteristic As New ColumnHeader
        Dim hdrOperator As New ColumnHeader
        Dim hdrValue As New ColumnHeader

        Me.oRestrictions.Columns.Clear()

        Me.oRestrictions.Enabled = True
        Me.oRestrictions.View = System.Windows.Forms.View.Details

        hdrCharacteristic.Text = Me.mTextColCharacteristic
        hdrCharacteristic.TextAlign = System.Windows.Forms.HorizontalAlignment.Left

        hdrOperator.Text = Me.mTextColOperator
        hdrOperator.TextAlign = System.Windows.Forms.HorizontalAlignment.Left

        hdrValue.Text = Me.mTextColValue
        hdrValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Left

        Me.oRestrictions.Columns.Add(hdrCharacteristic)
        Me.oRestrictions.Columns.Add(hdrOperator)
        Me.oRestrictions.Columns.Add(hdrValue)

    End Sub

    ''' <summary>
    ''' Rebuilds every row from the edited restrictions; skipped while the list has no handle.
    ''' </summary>
    Sub ToRestrictions()

        Dim lCellRestriction As QDbExceptionCellRestriction = Nothing
        Dim lItem As ListViewItem = Nothing

        If Me.oRestrictions.IsHandleCreated Then

            Me.oRestrictions.Items.Clear()

            For Each lCellRestriction In Me.mException.EditedExceptionCellRestrictions
                lItem = NewListViewItem(lCellRestriction)
                Me.oRestrictions.Items.Add(lItem)
                If Me.mSelectedLine Is lCellRestriction Then
                    lItem.Selected = True
                End If
            Next

            Me.oRestrictions.Refresh()

        End If

    End Sub

    ''' <summary>
    ''' Variables are wrapped in ampersands, e.g. a variable named X shows as &amp;X&amp;; other
    ''' objects show their plain name and Nothing gives an empty string.
    ''' </summary>
    Private Function ValueName(ByVal iValue As IQDNamedObject) As String

        Dim lValueName As String

        lValueName = ""

        If Not iValue Is Nothing Then

            If TypeOf iValue Is QDbVariable Then
                lValueName = String.Format("&{0}&", iValue.Name)
            Else
                lValueName = iValue.Name
            End If

        End If

        Return lValueName

    End Function

    ''' <summary>
    ''' Builds one row; the value cell is added only when a low value exists, so such rows have two
    ''' cells. Tag keeps the restriction so the selection handler can recover it.
    ''' </summary>
    Private Function NewListViewItem(ByVal iCellRestriction As QDbExceptionCellRestriction) As ListViewItem

        Dim lItem As ListViewItem
        Dim lInfoObject As QDbCharacteristic

        lItem = New ListViewItem
        lInfoObject = QDbCharacteristic.Create(iCellRestriction.Characteristic.Value)
        lItem.Text = lInfoObject.Text.ValueResolvedPlain
        lItem.SubItems.Add(iCellRestriction.OperatorCellRestriction.Text)
        If Not iCellRestriction.LowCellRestriction.Value Is Nothing Then
            lItem.SubItems.Add(Me.ValueName(iCellRestriction.LowCellRestriction.Value))
        End If

        lItem.Tag = iCellRestriction

        Return lItem

    End Function

    ''' <summary>
    ''' Loads the edited restriction's characteristic, operator and low value into the editors
    ''' through one-entry multi-property wrappers, then works out Add and lays the controls out.
    ''' </summary>
    Sub ToDialog()

        Dim lPropertyCharacteristic As New QDpPropertyMulti
        Dim lPropertyOperator As New QDpPropertyMulti
        Dim lPropertyLow As New QDpPropertyMulti

        Me.oCharacteristic.Items.Clear()
        Me.oOperator.Items.Clear()
        Me.oValue.Value = Nothing

        lPropertyCharacteristic.Add(Me.mException.EditedCellRestriction.Characteristic)
        lPropertyOperator.Add(Me.mException.EditedCellRestriction.OperatorCellRestriction)
        lPropertyLow.Add(Me.mException.EditedCellRestriction.LowCellRestriction)

        ' Data providers are set before FromPropertyMulti so the editors have their value sources
        ' when they are filled.
        oCharacteristic.DataProvider = QDmMetaBase.MetaCharacteristic
        oOperator.DataProvider = QDmMetaBase.MetaCellRestrictionOperator

        Me.oCharacteristic.FromPropertyMulti(lPropertyCharacteristic)
        Me.oOperator.FromPropertyMulti(lPropertyOperator)
        Me.oValue.FromPropertyMulti(lPropertyLow)

        Me.oAdd.Enabled = Me.AddEnabled

        Me.OnResize(Nothing)

    End Sub

    ''' <summary>
    ''' Opens the editors for a new line: only Add stays available (unless read-only) and the list
    ''' selection is forgotten.
    ''' </summary>
    Private Sub oNewClickHandler(ByVal iSender As Object, _
                                 ByVal iE As EventArgs) _
                                 Handles oNew.Click


        Me.EnableRestrictionLineDefinition(True)

        Me.oNew.Enabled = False
        Me.oAdd.Enabled = Not Me.DisplayMode
        Me.oRemove.Enabled = False
        mSelectedLine = Nothing

    End Sub

    ''' <summary>
    ''' Locks the editors again and returns the buttons to the idle state, with only New offered.
    ''' </summary>
    Private Sub oAddClickHandler(ByVal iSender As Object, _
                                 ByVal iE As EventArgs) _
                                 Handles oAdd.Click

        Me.EnableRestrictionLineDefinition(False)

        Me.oAdd.Enabled = False
        Me.oNew.Enabled = Not Me.DisplayMode
        Me.oRemove.Enabled = False
        mSelectedLine = Nothing

    End Sub

    ''' <summary>
    ''' Same idle state as after Add, but the remembered selection is kept.
    ''' </summary>
    Private Sub oRemoveClickHandler(ByVal iSender As Object, _
                                    ByVal iE As EventArgs) _
                                    Handles oRemove.Click

        Me.EnableRestrictionLineDefinition(False)
        Me.oAdd.Enabled = False
        Me.oNew.Enabled = Not Me.DisplayMode
        Me.oRemove.Enabled = False

    End Sub

    ''' <summary>
    ''' lOk here means the value editor stays read-only. EQ with a chosen characteristic edits
    ''' values of that characteristic with variables and F4; HL edits a formula with variables but
    ''' no F4. Example: EQ with no characteristic leaves lOk True, so the value stays read-only.
    ''' </summary>
    Private Sub InitValueTextBox()

        Dim lOk As Boolean

        lOk = True

        If Me.oOperator.Value = "EQ" Then
            If Me.oCharacteristic.Value <> "" Then
                Me.oValue.Characteristic = CType(QDgGlobal.InfoObjects.Item(Me.oCharacteristic.Value), QDbCharacteristic)
                Me.oValue.WithVariables = True
                Me.oValue.WithF4 = True
                lOk = False
            End If
        ElseIf Me.oOperator.Value = "HL" Then
            Me.oValue.Characteristic = QDmMetaBase.MetaFormula
            Me.oValue.WithVariables = True
            Me.oValue.WithF4 = False
            lOk = False
        End If

        Me.oValue.ReadOnly = (lOk OrElse Me.DisplayMode)

    End Sub

    ''' <summary>
    ''' AL, NA, AG and an empty operator lock the value; HL unlocks it as a constant before
    ''' InitValueTextBox configures it; any other operator leaves the choice to InitValueTextBox.
    ''' IsConstant is reset first so only HL keeps it.
    ''' </summary>
    Private Sub OperatorChangedHandler(ByVal iSender As Object, _
                                       ByVal e As QDaEventArgs) _
                                       Handles oOperator.Changed


        Me.oValue.IsConstant = False

        Select Case Me.oOperator.Value
            Case "AL", "NA", "AG"
                Me.oValue.ReadOnly = True
            Case "HL"
                Me.oValue.ReadOnly = False
                Me.oValue.IsConstant = True
                Me.InitValueTextBox()
            Case ""
                Me.oValue.ReadOnly = True
            Case Else
                Me.InitValueTextBox()
        End Select

    End Sub

    ''' <summary>
    ''' Only the first selected row counts; its restriction's key goes to the select command, run
    ''' through the command manager with the shared context. A cleared selection (no rows picked)
    ''' changes nothing.
    ''' </summary>
    Private Sub oCellRestrictionsSelectedIndexChangedHandler(ByVal iSender As Object, _
                                                             ByVal iE As EventArgs) _
                                                             Handles oRestrictions.SelectedIndexChanged

        Dim lCellRestriction As QDbExceptionCellRestriction

        lCellRestriction = Nothing

        If Me.oRestrictions.SelectedItems.Count > 0 Then
            lCellRestriction = CType(Me.oRestrictions.SelectedItems(0).Tag, QDbExceptionCellRestriction)
            mSelectedLine = lCellRestriction

            Me.mCommandSelectExceptionRestriction.Key = lCellRestriction.Key

            Me.mCommandSelectExceptionRestriction.SetCommandContext(Me.mCommandContext)
            Me.mCommandManager.DoExecuteCommand(Me.mCommandSelectExceptionRestriction)

            Me.EnableRestrictionLineDefinition(True)

            Me.oNew.Enabled = Not Me.DisplayMode
            Me.oRemove.Enabled = Not Me.DisplayMode
            Me.oAdd.Enabled = Not Me.DisplayMode

            oCharacteristic.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The value editor is editable only for EQ or HL, and never in display mode. When hosted on a
    ''' QDfEditBase form, Add is passed to AcceptButtonChange while editing and Nothing otherwise.
    ''' </summary>
    Private Sub EnableRestrictionLineDefinition(ByVal iEnable As Boolean)

        oCharacteristic.ReadOnly = ((Not iEnable) OrElse Me.DisplayMode)
        oOperator.ReadOnly = ((Not iEnable) OrElse Me.DisplayMode)
        oValue.ReadOnly = ((Not iEnable) OrElse Me.DisplayMode _
            OrElse ((Me.oOperator.Value <> "EQ") _
                    AndAlso (Me.oOperator.Value <> "HL")))

        Dim lFormEdit As QDfEditBase = CType(Me.FindForm, QDfEditBase)
        If Not lFormEdit Is Nothing Then
            If iEnable Then lFormEdit.AcceptButtonChange(oAdd) Else lFormEdit.AcceptButtonChange(Nothing)
        End If

    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)

        MyBase.OnResize(e)

        Me.ResizeColumns()
        Me.ResizeControls()

    End Sub

    ''' <summary>
    ''' Splits the list width minus 4 evenly; e.g. width 304 gives 300 / 3 = 100 per column, and 305
    ''' gives 301 / 3 = 100.33, which CInt rounds to 100.
    ''' </summary>
    Private Sub ResizeColumns()

        Dim lWidth As Integer
        Dim lFullSize As Integer
        Dim lColumn As ColumnHeader

        lWidth = 0

        lFullSize = Me.oRestrictions.Width - 4
        If Me.oRestrictions.Columns.Count > 0 Then
            lWidth = CInt(lFullSize / Me.oRestrictions.Columns.Count)
            For Each lColumn In Me.oRestrictions.Columns
                lColumn.Width = lWidth
            Next lColumn
        End If

    End Sub

    ''' <summary>
    ''' Places the three editors side by side, each a third of the panel; e.g. panel width 300 puts
    ''' characteristic at 0, operator at 100 and value at 200, each 100 wide.
    ''' </summary>
    Private Sub ResizeControls()

        Dim lWidth As Integer

        lWidth = CInt(Me.oPanelRestriction.Width / 3)
        Me.oCharacteristic.Left = 0
        Me.oCharacteristic.Width = lWidth

        Me.oOperator.Left = Me.oCharacteristic.Right
        Me.oOperator.Width = lWidth

        Me.oValue.Left = Me.oOperator.Right
        Me.oValue.Width = lWidth

    End Sub

    ''' <summary>
    ''' Starts from the display-mode rule, then Select Case True takes the first true case: no
    ''' characteristic, no operator, or EQ or HL with empty value text each turn Add off. Example:
    ''' operator EQ with empty text returns False.
    ''' </summary>
    Private Function AddEnabled() As Boolean

        Dim lAddEnabled As Boolean

        lAddEnabled = Not Me.DisplayMode
        Select Case True
            Case Me.oCharacteristic.Value = ""
                lAddEnabled = False
            Case Me.oOperator.Value = ""
                lAddEnabled = False
            Case Me.oOperator.Value = "EQ" AndAlso Me.oValue.EditText = ""
                lAddEnabled = False
            Case Me.oOperator.Value = "HL" AndAlso Me.oValue.EditText = ""
                lAddEnabled = False
        End Select

        ' Side effect: while Add is disabled the value editor is told to hold back its Changed
        ' event.
        Me.oValue.PreventChangedEvent = Not lAddEnabled

        Return lAddEnabled

    End Function

    ''' <summary>
    ''' A new characteristic changes what EQ values may be, so the value editor is set up again.
    ''' </summary>
    Private Sub oCharacteristicChangedHandler(ByVal iSource As Object, ByVal e As QDaEventArgs) _
        Handles oCharacteristic.Changed

        Me.InitValueTextBox()

    End Sub

    ''' <summary>
    ''' Every edit of the value text re-evaluates Add, which also updates PreventChangedEvent
    ''' through AddEnabled.
    ''' </summary>
    Private Sub ValueTextChangedHandler() _
       Handles oValue.EditTextChanged

        Me.oAdd.Enabled = Me.AddEnabled

    End Sub

End Class

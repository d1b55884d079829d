' A user control for editing the lines of one condition, each tying a member of one or two
' structures to an operator and a single value or a range. InitCommands must run before Init,
' because InitCommandContexts hands the shared context to the four command clones it creates. Init
' stores the condition and structures, then builds texts, the command context, the editor fields
' and the list columns, loads the condition's edited line into the editor and fills the list from
' the edited lines. Picking a list row runs the select command through the command manager and
' unlocks the editor. When access is below Change, every control stays read-only.
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports System.Collections
Imports System.ComponentModel

Friend Class QDuCondition
    Inherits System.Windows.Forms.UserControl
    Implements IQDControl

    'ContextMenu Commands
    Private mCommandManager As QDbCommandManager

    ''' <summary>
    ''' Built by InitCommandContexts over mViews and shared by all four command clones;
    ''' CommandContext exposes it to plug-ins.
    ''' </summary>
    Private mCommandContext As QDbCommandContext
    ''' <summary>
    ''' The four fields hold clones of the registered commands; only the clones get the
    ''' ConditionEdit area type and this control's context.
    ''' </summary>
    Private mCommandNewConditionLine As QDbCommandNewConditionLine
    Private mCommandAddConditionLine As QDbCommandAddConditionLine
    Private mCommandRemoveConditionLine As QDbCommandRemoveConditionLine
    Private mCommandSelectConditionLine As QDbCommandSelectConditionLine

    ''' <summary>
    ''' Holds the single display view of mCondition that the command context is built on; each Init
    ''' clears and refills it.
    ''' </summary>
    Private mViews As QDcView = New QDcView(QDgGlobal.DisplayClassAndMethod)

    ' The condition shown and the structures its lines refer to (set by Init)
    Private mCondition As QDbCondition
    Private mStructure1 As QDbStructure
    Private mStructure2 As QDbStructure
    ' The condition line last selected in the list
    Private mSelectedLine As QDbConditionLine

    ''' <summary>
    ''' False while ToConditionLines rebuilds the list, so the selection events raised by Clear, Add
    ''' and Selected do not run the select command.
    ''' </summary>
    Private mLineChangeEnabled As Boolean = True
    Private mTextColStructure As String = ""
    Private mTextColOperator As String = ""
    Private mTextColValues As String = ""
    ''' <summary>
    ''' mTextValue and mTextValueFrom are swapped into oValueFrom's label by OperatorChangedHandler,
    ''' depending on whether a range operator is chosen.
    ''' </summary>
    Private mTextValue As String = ""
    Private mTextValueFrom As String = ""
    Private mTextValueTo As String = ""

    Public Sub New()
        MyBase.New()

        'The InitializeComponent() call is required for Windows Forms designer support.
        InitializeComponent()
    End Sub

#Region "IQDControl"
    Sub InitContextMenu(ByVal iPopupMenuManager As PopupMenusManager, _
                        ByVal iPopupMenu As PopupMenu) _
    Implements IQDControl.InitContextMenu
        'Not used
    End Sub

    Sub InitImageLists() Implements IQDControl.InitImageLists
        'Not used
    End Sub

    Sub InitTexts() Implements IQDControl.InitTexts
        ' The column texts are only cached here; InitColumns reads them, so Init must call this
        ' first.
        mTextColStructure = QDgGlobal.TextPool("157", "Structure")
        mTextColOperator = QDgGlobal.TextPool("502", "Operator")
        mTextColValues = QDgGlobal.TextPool("547", "Values")
        ' The structure labels are set only once Init has stored the structures; calls made before
        ' that skip them.
        If mStructure1 IsNot Nothing Then
            oStructure1.Text = mStructure1.Text.ValueResolvedPlain()
        End If
        If mStructure2 IsNot Nothing Then
            oStructure2.Text = mStructure2.Text.ValueResolvedPlain()
        End If
        oOperator.Text = QDgGlobal.TextPool("502", "Operator")

        ' The From field starts with the plain values label, and the To field is hidden until a
        ' range operator is chosen.
        mTextValue = QDgGlobal.TextPool("547", "Values")
        mTextValueFrom = QDgGlobal.TextPool("ZYG", "From Value")
        oValueFrom.TextLabel = mTextValue
        oValueTo.TextLabel = QDgGlobal.TextPool("ZYF", "To Value")
    End Sub


    Property TechnicalNamePresentation() As QDeTechnicalNamePresentation _
    Implements IQDControl.TechnicalNamePresentation
        Get
            ' Technical names are not shown here, so the getter reports Nil and the setter ignores
            ' its value.
            Return QDeTechnicalNamePresentation.Nil
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            'not evaluated
        End Set
    End Property
#End Region

#Region "Properties"
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property Cursor() As Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As Cursor)
            MyBase.Cursor = Value
        End Set
    End Property
    '''<summary>
    '''Command Context for interaction with plug-ins.
    ''' </summary>
    ''' <returns>Current command context</returns>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property CommandContext() As QDbCommandContext
        Get
            Return mCommandContext
        End Get
    End Property

    Private ReadOnly Property DisplayMode() As Boolean
        Get
            ' True means read-only. It reads mCondition, so calling it before Init throws a
            ' NullReferenceException.
            Return (mCondition.AccessAchieved < QDeAccess.Change)
        End Get
    End Property

#End Region

#Region "Attached Methods"
    Public Function Init(ByVal iCondition As QDbCondition, _
                         ByVal iStructure1 As QDbStructure, _
                         ByVal iStructure2 As QDbStructure) As Boolean
        ' Nothing below sets lOk to False, so Init returns True on every path that completes.
        Dim lOk As Boolean = True

        mCondition = iCondition
        mStructure1 = iStructure1
        mStructure2 = iStructure2

        ' A Nothing structure hides its field; only the second is expected to be optional.
        oStructure1.Visible = (mStructure1 IsNot Nothing)
        oStructure2.Visible = (mStructure2 IsNot Nothing)
        oStructure1.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oStructure2.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oOperator.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text

        ' Order matters: texts before columns (headers), command context before any row selection,
        ' editor load before the list.
        InitTexts()
        InitCommandContexts()
        InitUI()
        InitColumns()
        ToDialog()
        ToConditionLines()

        ' Display mode forces all three buttons off again, whatever InitUI and ToDialog have set.
        If DisplayMode = True Then
            oNew.Enabled = False
            oAdd.Enabled = False
            oRemove.Enabled = False
        End If
        ' Both layouts depend on the column count and on mStructure2, so they run after
        ' InitColumns.
        ResizeColumns()
        ResizeControls()

        Return lOk
    End Function

    ''' <summary>
    ''' mCondition stays set, so DisplayMode still works; with mStructure2 cleared, ResizeControls
    ''' falls back to the three-field layout.
    ''' </summary>
    Public Sub Clear()
        oConditionLines.Items.Clear()
        oStructure1.Items.Clear()
        oStructure2.Items.Clear()
        oOperator.Items.Clear()
        oValueFrom.Text = ""
        oValueTo.Text = ""
        mSelectedLine = Nothing
        mStructure1 = Nothing
        mStructure2 = Nothing
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Each command is fetched by name, cloned and marked ConditionEdit. The select command has no
    ''' button and is run only from the list selection handler.
    ''' </summary>
    Public Sub InitCommands() Implements IQDControl.InitCommands
        mCommandNewConditionLine = CType(QDbApplicationData.Commands("NewConditionLine"), QDbCommandNewConditionLine)
        mCommandNewConditionLine = CType(mCommandNewConditionLine.Clone, QDbCommandNewConditionLine)
        mCommandNewConditionLine.CurrentCommandContext.AreaType = QDeAreaType.ConditionEdit
        oNew.Command = mCommandNewConditionLine
        mCommandAddConditionLine = CType(QDbApplicationData.Commands("AddConditionLine"), QDbCommandAddConditionLine)
        mCommandAddConditionLine = CType(mCommandAddConditionLine.Clone, QDbCommandAddConditionLine)
        mCommandAddConditionLine.CurrentCommandContext.AreaType = QDeAreaType.ConditionEdit
        oAdd.Command = mCommandAddConditionLine
        mCommandRemoveConditionLine = CType(QDbApplicationData.Commands("RemoveConditionLine"), QDbCommandRemoveConditionLine)
        mCommandRemoveConditionLine = CType(mCommandRemoveConditionLine.Clone, QDbCommandRemoveConditionLine)
        mCommandRemoveConditionLine.CurrentCommandContext.AreaType = QDeAreaType.ConditionEdit
        oRemove.Command = mCommandRemoveConditionLine
        mCommandSelectConditionLine = CType(QDbApplicationData.Commands("SelectConditionLine"), QDbCommandSelectConditionLine)
        mCommandSelectConditionLine = CType(mCommandSelectConditionLine.Clone, QDbCommandSelectConditionLine)
        mCommandSelectConditionLine.CurrentCommandContext.AreaType = QDeAreaType.ConditionEdit
    End Sub

    Private Sub InitCommandContexts()
        ' Clearing first keeps a single view when Init is called again.
        mViews.Clear()
        mViews.Add(mCondition.ToDisplay(QDeAreaType.ConditionEdit), False)
        ' This manager runs the select command in oConditionLinesSelectedIndexChangedHandler.
        mCommandManager = QDgGlobal.CommandManager(Me)
        mCommandContext = New QDbCommandContext(QDeAreaType.ConditionEdit, mViews)
        mCommandNewConditionLine.SetCommandContext(mCommandContext)
        mCommandRemoveConditionLine.SetCommandContext(mCommandContext)
        mCommandAddConditionLine.SetCommandContext(mCommandContext)
        mCommandSelectConditionLine.SetCommandContext(mCommandContext)
    End Sub

    Private Sub InitUI()
        ' The editor starts read-only until New is clicked or a row is selected.
        EnableConditionLineDefinition(False)

        ' Both value fields are formula editors that accept variables and allow an empty value.
        oValueFrom.Characteristic = QDmMetaBase.MetaFormula
        oValueFrom.IsConstant = False
        oValueFrom.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oValueFrom.WithVariables = True
        oValueFrom.Visible = True
        oValueFrom.oButtonVariable.ButtonStates = QDeButtonStatesAllowed.Two

        oValueTo.Characteristic = QDmMetaBase.MetaFormula
        oValueTo.IsConstant = False
        oValueTo.WithVariables = True
        oValueTo.Visible = False
        oValueTo.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oValueTo.oButtonVariable.ButtonStates = QDeButtonStatesAllowed.Two

        oRemove.Enabled = False
        oAdd.Enabled = False
        ' New is offered only when a first structure exists and editing is allowed.
        oNew.Enabled = ((mStructure1 IsNot Nothing) AndAlso (Not DisplayMode))
        ' InitColumns, which Init calls next, turns the list back on.
        oConditionLines.Enabled = False
        oStructure1.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oStructure2.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oOperator.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
    End Sub

    ''' <summary>
    ''' Columns are Structure, an optional second Structure, Operator and Values. The optional
    ''' column must match NewListViewItem, which adds an empty sub-item when mStructure2 is set but
    ''' the line has no second member.
    ''' </summary>
    Private Sub InitColumns()
        Dim lColumnHeaderStructure1 As New ColumnHeader
        Dim lColumnHeaderStructure2 As New ColumnHeader
        Dim lColumnHeaderOperator As New ColumnHeader
        Dim lColumnHeaderValues As New ColumnHeader

        oConditionLines.Columns.Clear()
        oConditionLines.Enabled = True
        oConditionLines.View = View.Details

        lColumnHeaderStructure1.Text = mTextColStructure
        lColumnHeaderStructure1.TextAlign = HorizontalAlignment.Left
        lColumnHeaderStructure2.Text = mTextColStructure
        lColumnHeaderStructure2.TextAlign = HorizontalAlignment.Left
        lColumnHeaderOperator.Text = mTextColOperator
        lColumnHeaderOperator.TextAlign = HorizontalAlignment.Left
        lColumnHeaderValues.Text = mTextColValues
        lColumnHeaderValues.TextAlign = HorizontalAlignment.Left

        oConditionLines.Columns.Add(lColumnHeaderStructure1)
        If mStructure2 IsNot Nothing Then
            oConditionLines.Columns.Add(lColumnHeaderStructure2)
        End If
        oConditionLines.Columns.Add(lColumnHeaderOperator)
        oConditionLines.Columns.Add(lColumnHeaderValues)
    End Sub

    Public Sub ToConditionLines()
        Dim lConditionLine As QDbConditionLine
        Dim lConditionLineItem As ListViewItem

        ' Turned back on only after the rebuild, so this method must not exit early in between.
        mLineChangeEnabled = False
        lConditionLine = Nothing
        lConditionLineItem = Nothing
        oConditionLines.Items.Clear()

        For Each lConditionLine In mCondition.EditedConditionLines
            lConditionLineItem = NewListViewItem(lConditionLine)
            oConditionLines.Items.Add(lConditionLineItem)
            ' Rows are matched to mSelectedLine by reference, so the selection survives a rebuild
            ' only if the same line object is still in EditedConditionLines.
            If mSelectedLine Is lConditionLine Then
                lConditionLineItem.Selected = True
            End If
        Next

        oConditionLines.Refresh()
        mLineChangeEnabled = True
    End Sub

    ''' <summary>
    ''' A variable is wrapped in ampersands (a variable named V gives "&amp;V&amp;"), any other
    ''' object shows its Name, and Nothing gives "".
    ''' </summary>
    Private Function ValueName(ByVal iValue As IQDNamedObject) As String
        Dim lTextOutput As String = ""

        If iValue IsNot Nothing Then
            If TypeOf iValue Is QDbVariable Then
                lTextOutput = String.Format("&{0}&", iValue.Name)
            Else
                lTextOutput = iValue.Name
            End If
        End If
        Return lTextOutput
    End Function

    Private Function NewListViewItem(ByVal iConditionLine As QDbConditionLine) As ListViewItem
        Dim lMetaOperator As QDmOperator = QDmMetaBase.MetaOperator
        Dim lElement As IQDStructureMember = Nothing
        Dim lElement2 As IQDStructureMember = Nothing
        Dim lNewListViewItem As New ListViewItem
        Dim lHighText As String = ""
        Dim lLowText As String = ""

        ' An empty member key skips the lookup, leaving that column blank.
        If (iConditionLine.StructureMember1.Value <> Nothing) AndAlso _
           (iConditionLine.StructureMember1.Value <> "") Then
            ' The key is resolved through QDgGlobal.Elements; CType throws InvalidCastException if
            ' the element is not an IQDStructureMember.
            lElement = CType(QDgGlobal.Elements(iConditionLine.StructureMember1.Value), IQDStructureMember)
        End If
        If (iConditionLine.StructureMember2.Value <> Nothing) AndAlso _
           (iConditionLine.StructureMember2.Value <> "") Then
            lElement2 = CType(QDgGlobal.Elements(iConditionLine.StructureMember2.Value), IQDStructureMember)
        End If
        If lElement IsNot Nothing Then
            lNewListViewItem.Text = lElement.Text
        End If
        If lElement2 IsNot Nothing Then
            lNewListViewItem.SubItems.Add(lElement2.Text)
        ElseIf mStructure2 IsNot Nothing Then
            lNewListViewItem.SubItems.Add("")
        End If
        ' The operator code is shown through the MetaOperator value table rather than raw.
        lNewListViewItem.SubItems.Add(lMetaOperator.Values(iConditionLine.Operator.Value).ToString)
        lHighText = ValueName(iConditionLine.High.Value)
        lLowText = ValueName(iConditionLine.Low.Value)
        ' An empty High shows Low alone; otherwise the range is shown as "[low;high]", for example
        ' Low A with High variable V gives "[A;&V&]".
        If lHighText = "" Then
            lNewListViewItem.SubItems.Add(lLowText)
        Else
            lNewListViewItem.SubItems.Add(String.Format("[{0};{1}]", lLowText, lHighText))
        End If
        ' The Tag carries the line back to the selection handler.
        lNewListViewItem.Tag = iConditionLine
        Return lNewListViewItem
    End Function

    ''' <summary>
    ''' Loads the condition's EditedConditionLine into the editor, wrapping each property in a
    ''' one-entry QDpPropertyMulti, while layout is suspended for every nested control.
    ''' </summary>
    Public Sub ToDialog()
        Dim lPropertyStructure1 As New QDpPropertyMulti
        Dim lPropertyStructure2 As New QDpPropertyMulti
        Dim lPropertyOperator As New QDpPropertyMulti
        Dim lPropertyLow As New QDpPropertyMulti
        Dim lPropertyHigh As New QDpPropertyMulti
        Dim lControls As IList = QDgGlobal.GetControlListDeep(Me)
        Dim lControl As Control = Nothing

        For Each lControl In lControls
            lControl.SuspendLayout()
        Next

        oStructure1.Items.Clear()
        oStructure2.Items.Clear()
        oOperator.Items.Clear()
        oValueFrom.Value = Nothing
        oValueTo.Value = Nothing
        lPropertyStructure1.Add(mCondition.EditedConditionLine.StructureMember1)
        lPropertyStructure2.Add(mCondition.EditedConditionLine.StructureMember2)
        lPropertyOperator.Add(mCondition.EditedConditionLine.Operator)
        lPropertyLow.Add(mCondition.EditedConditionLine.Low)
        lPropertyHigh.Add(mCondition.EditedConditionLine.High)
        ' The same MetaStructure object is pointed first at mStructure1, then at mStructure2, and
        ' each field is filled right after its switch.
        QDmMetaBase.MetaStructure.Structure = mStructure1
        oStructure1.DataProvider = QDmMetaBase.MetaStructure
        oStructure1.FromPropertyMulti(lPropertyStructure1)
        If mStructure2 IsNot Nothing Then
            QDmMetaBase.MetaStructure.Structure = mStructure2
            oStructure2.DataProvider = QDmMetaBase.MetaStructure
            oStructure2.FromPropertyMulti(lPropertyStructure2)
        End If
        oOperator.DataProvider = QDmMetaBase.MetaOperator
        oOperator.FromPropertyMulti(lPropertyOperator)
        oValueFrom.FromPropertyMulti(lPropertyLow)
        oValueTo.FromPropertyMulti(lPropertyHigh)

        ' Add is offered only if the loaded line already has every required entry.
        oAdd.Enabled = AddEnabled()

        ' Applies the visibility of each property item before layout resumes.
        For Each lControl In lControls
            If TypeOf lControl Is QDuPropItemBase Then
                DirectCast(lControl, QDuPropItemBase).VisibleApply()
            End If
        Next

        For Each lControl In lControls
            lControl.ResumeLayout()
            lControl.PerformLayout()
        Next

        ' Runs the column and field sizing for the newly loaded content.
        OnResize(Nothing)
    End Sub


    'Events
    Private Sub oNewClickHandler(ByVal iSender As Object, ByVal iE As EventArgs) Handles oNew.Click
        ' Starts a new line: the editor unlocks, Add becomes available and no list row counts as
        ' selected.
        EnableConditionLineDefinition(True)
        oNew.Enabled = False
        oAdd.Enabled = ((Not DisplayMode))
        oRemove.Enabled = False
        mSelectedLine = Nothing
    End Sub

    ''' <summary>
    ''' Only resets the editor state and the selection reference; New is offered again unless in
    ''' display mode.
    ''' </summary>
    Private Sub oAddClickHandler(ByVal iSender As Object, ByVal iE As EventArgs) Handles oAdd.Click
        EnableConditionLineDefinition(False)
        oAdd.Enabled = False
        oNew.Enabled = ((Not DisplayMode))
        oRemove.Enabled = False
        mSelectedLine = Nothing
    End Sub

    ''' <summary>
    ''' Unlike New and Add, this keeps mSelectedLine.
    ''' </summary>
    Private Sub oRemoveClickHandler(ByVal iSender As Object, ByVal iE As EventArgs) Handles oRemove.Click
        EnableConditionLineDefinition(False)
        oAdd.Enabled = False
        oNew.Enabled = ((Not DisplayMode))
        oRemove.Enabled = False
    End Sub

    Private Sub OperatorChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oOperator.Changed
        Dim lOperator As String = oOperator.Value

        ' BT and NB take a range: the From field is relabelled and the To field shown. Any other
        ' code, including empty, shows the From field alone.
        Select Case lOperator
            Case "BT", "NB"
                oValueFrom.TextLabel = mTextValueFrom
                oValueTo.Visible = True
                Exit Sub
            Case Else
                oValueFrom.TextLabel = mTextValue
                oValueTo.Visible = False
        End Select
    End Sub

    Private Sub oConditionLinesSelectedIndexChangedHandler(ByVal iSender As Object, ByVal iE As System.EventArgs) Handles oConditionLines.SelectedIndexChanged
        Dim lConditionLine As QDbConditionLine = Nothing

        ' Ignores the selection events that ToConditionLines raises while rebuilding.
        If mLineChangeEnabled = True Then
            If oConditionLines.SelectedItems.Count > 0 Then
                lConditionLine = CType(oConditionLines.SelectedItems(0).Tag, QDbConditionLine)
                mSelectedLine = lConditionLine
                ' The command is keyed by the line's Key and gets its context again before each
                ' run.
                mCommandSelectConditionLine.Key = lConditionLine.Key
                mCommandSelectConditionLine.SetCommandContext(mCommandContext)
                mCommandManager.DoExecuteCommand(mCommandSelectConditionLine)
                EnableConditionLineDefinition(True)
                oNew.Enabled = (Not DisplayMode)
                oRemove.Enabled = (Not DisplayMode)
                oAdd.Enabled = (Not DisplayMode)
                ' For range operators focus goes to the To field, otherwise to the From field.
                If oValueTo.Visible = True Then
                    oValueTo.Focus()
                Else
                    oValueFrom.Focus()
                End If
            End If
        End If
    End Sub

    Private Sub EnableConditionLineDefinition(ByVal iEnable As Boolean)
        Dim lParentForm As QDfEditBase

        ' Each field is editable only when enabled and not in display mode.
        oStructure1.ReadOnly = ((Not iEnable) OrElse DisplayMode)
        oStructure2.ReadOnly = ((Not iEnable) OrElse DisplayMode)
        oOperator.ReadOnly = ((Not iEnable) OrElse DisplayMode)
        oValueFrom.ReadOnly = ((Not iEnable) OrElse DisplayMode)
        oValueTo.ReadOnly = ((Not iEnable) OrElse DisplayMode)

        ' The host form must be a QDfEditBase or none at all; any other form type makes CType
        ' throw.
        lParentForm = CType(FindForm(), QDfEditBase)
        If Not lParentForm Is Nothing Then
            If iEnable = True Then
                ' While a line is being edited, Enter triggers Add.
                lParentForm.AcceptButtonChange(oAdd)
            Else
                lParentForm.AcceptButtonChange(Nothing)
            End If
        End If
    End Sub

    'Visuals / Design
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ResizeColumns()
        ResizeControls()
    End Sub

    Private Sub ResizeColumns()
        Dim lColumnWidth As Integer = 0
        ' The width is split evenly after 4 pixels of margin, for example 404 with 4 columns gives
        ' 100 each; CInt rounds 400/3 to 133.
        Dim lAvailableWidth As Integer = oConditionLines.Width - 4
        Dim lColumn As ColumnHeader

        If oConditionLines.Columns.Count > 0 Then
            lColumnWidth = CInt(lAvailableWidth / oConditionLines.Columns.Count)
            For Each lColumn In oConditionLines.Columns
                lColumn.Width = lColumnWidth
            Next
        End If
    End Sub

    Private Sub ResizeControls()
        Dim lWidth As Integer = oPanelCondition.Width
        Dim lTwo As Integer = 0

        If mStructure2 Is Nothing Then
            ' Without a second structure the width is split in thirds (400 gives 132) and
            ' oStructure2 gets width 0, so the operator field starts right after the first
            ' structure. Otherwise it is split in quarters (400 gives 99).
            lTwo = CInt(lWidth / 3) - 1
            oStructure2.Width = 0
        Else
            lTwo = CInt(lWidth / 4) - 1
            oStructure2.Width = lTwo
            oStructure2.Height = oStructure1.Height
        End If
        oStructure1.Left = 0
        oStructure1.Width = lTwo
        oStructure2.Left = oStructure1.Right
        oStructure2.Height = oStructure1.Height
        oOperator.Left = oStructure2.Right
        oOperator.Width = lTwo
        oOperator.Height = oStructure1.Height
        oValueFrom.Left = oOperator.Right
        oValueFrom.Width = lTwo
        oValueFrom.Height = oStructure1.Height
        ' The To field lies over the From field in the same position and size.
        oValueTo.Left = oValueFrom.Left
        oValueTo.Width = oValueFrom.Width
        oValueTo.Height = oStructure1.Height
    End Sub

    ''' <summary>
    ''' Starts from "not display mode". The first missing required entry (structure, second
    ''' structure, operator, From value, or To value for BT/NB) makes it False.
    ''' </summary>
    Private Function AddEnabled() As Boolean
        Dim lReturn As Boolean

        lReturn = Not DisplayMode
        Select Case True
            Case mStructure1 IsNot Nothing AndAlso oStructure1.Value = ""
                lReturn = False

            Case mStructure2 IsNot Nothing AndAlso oStructure2.Value = ""
                lReturn = False

            Case oOperator.Value = ""
                lReturn = False

            Case oValueFrom.EditText = ""
                lReturn = False

            Case oOperator.Value = "BT" AndAlso oValueTo.EditText = ""
                lReturn = False

            Case oOperator.Value = "NB" AndAlso oValueTo.EditText = ""
                lReturn = False

        End Select
        Return lReturn
    End Function

    ''' <summary>
    ''' Add is re-checked on each edit of either value field.
    ''' </summary>
    Private Sub ValueTextChangedHandler() Handles oValueFrom.EditTextChanged, oValueTo.EditTextChanged
        oAdd.Enabled = AddEnabled()
    End Sub

#End Region

End Class

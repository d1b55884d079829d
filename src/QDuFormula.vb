' Hosts a formula editor made of an edit control that shows a QDbFormula's tokens, a double tree
' beside it and a keypad of token buttons. Setting Formula hands the formula to the edit control
' and then binds every keypad button to the formula's token list and the edit control. After
' binding, UpdateReadonly enables or locks the keypad and the edit control from the formula's
' access level. Typed characters are routed to the matching button's Execute, so typing and
' clicking insert tokens the same way. Backspace and Delete gather view tokens into a set and run
' the "DeleteToken" command through the global command manager.
Partial Friend Class QDuFormula
    Implements IQDControl
    Implements IQDEventDispatcher

#Region "Member Variables"
#Region "ContextMenueHandling"
    Private mPopupMenuViewer As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager
    ''' <summary>
    ''' These hold the command objects from the most recent DeleteToken call, and each call replaces
    ''' all three.
    ''' </summary>
    Private mCommandManager As QDbCommandManager
    Private mCommandContext As QDbCommandContext
    Private mCommandDeleteToken As QDbCommandDeleteToken
#End Region
    ''' <summary>
    ''' DeleteToken reuses this set and clears it before filling it, so tokens from an earlier key
    ''' press are not carried into the next command.
    ''' </summary>
    Private mViewTokens As New QDcView(QDgGlobal.DisplayClassAndMethod())
#End Region

#Region "New and init"
    Sub New()
        MyBase.New()
        InitializeComponent()
        ' OnNew runs after InitializeComponent so that the child controls it configures already
        ' exist.
        OnNew()
    End Sub

    Private Sub OnNew()

        ' The test button is shown only to debug users.
        Button1.Visible = QDgDebug.IsDebugUser()

        ' Formula text in the edit control is shown in a bold 9.75-point font.
        oEditControl.Font = New System.Drawing.Font(
          "Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold,
          System.Drawing.GraphicsUnit.Point, CType(0, Byte))

    End Sub

    Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
    End Sub

    Public Sub InitCommands() Implements IQDControl.InitCommands
    End Sub

    Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
        ' The same popup menu is attached to the double tree and to the edit control, so both show
        ' one context menu.
        oDoubleTree.InitContextMenu(iPopupMenuManager, iPopupMenu)
        iPopupMenuManager.SetXPContextMenu(oEditControl, iPopupMenu)
    End Sub

    Protected Overridable Sub InitImageLists()
        Dim oImageList As ImageList = QDgGlobal.ImageList
    End Sub

    ''' <summary>
    ''' The explicit interface member forwards to the overridable method, so subclasses can change
    ''' image setup by overriding InitImageLists.
    ''' </summary>
    Private Sub IQDControl_InitImageLists() Implements IQDControl.InitImageLists
        Me.InitImageLists()
    End Sub

    ''' <summary>
    ''' The getter reads the tree's setting, while the setter pushes the value to both the tree and
    ''' the edit control so they present names alike.
    ''' </summary>
    Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return oDoubleTree.TechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            oDoubleTree.TechnicalNamePresentation = Value
            Me.EditControl.TechnicalNamePresentation = Value
        End Set
    End Property

    ''' <summary>
    ''' Each key is bound to a token source, the current formula's token list and the edit control.
    ''' The source is a digit string, a new bracket or separator token, or a shared operator looked
    ''' up in QDbFormula.Operators by its symbol. Formula must already be set, because
    ''' Formula.Tokens is read for every key. The two user keys take the "%" and "%A" operators.
    ''' </summary>
    Private Sub InitButtons()
        oKey9.Init("9", Formula.Tokens, oEditControl)
        oKey8.Init("8", Formula.Tokens, oEditControl)
        oKey7.Init("7", Formula.Tokens, oEditControl)
        oKey6.Init("6", Formula.Tokens, oEditControl)
        oKey5.Init("5", Formula.Tokens, oEditControl)
        oKey4.Init("4", Formula.Tokens, oEditControl)
        oKey3.Init("3", Formula.Tokens, oEditControl)
        oKey2.Init("2", Formula.Tokens, oEditControl)
        oKey1.Init("1", Formula.Tokens, oEditControl)
        oKey0.Init("0", Formula.Tokens, oEditControl)
        oKeyBracketLeft.Init(New QDbFormulaTokenBracketOpen, Formula.Tokens, oEditControl)
        oKeyBracketRight.Init(New QDbFormulaTokenBracketClose, Formula.Tokens, oEditControl)
        oKeyDot.Init(New QDbFormulaTokenDecimalSeparator, Formula.Tokens, oEditControl)
        oKeyComma.Init(New QDbFormulaTokenComma, Formula.Tokens, oEditControl)
        oKeyAdd.Init(QDbFormula.Operators.Item("+"), Formula.Tokens, oEditControl)
        oKeySubtract.Init(QDbFormula.Operators.Item("-"), Formula.Tokens, oEditControl)
        oKeyMultiply.Init(QDbFormula.Operators.Item("*"), Formula.Tokens, oEditControl)
        oKeyDivide.Init(QDbFormula.Operators.Item("/"), Formula.Tokens, oEditControl)
        oKeyPotenz.Init(QDbFormula.Operators.Item("**"), Formula.Tokens, oEditControl)
        oKeyUser1.Init(QDbFormula.Operators.Item("%"), Formula.Tokens, oEditControl)
        oKeyUser2.Init(QDbFormula.Operators.Item("%A"), Formula.Tokens, oEditControl)
        ' Enabled state is refreshed after binding because a newly assigned formula may carry a
        ' different access level.
        Me.UpdateReadonly()
    End Sub

    ''' <summary>
    ''' Editing is allowed only when the formula's achieved access is at least Change. With no
    ''' formula set, nothing is touched, so the keys and the read-only flag keep their previous
    ''' state.
    ''' </summary>
    Public Sub UpdateReadonly()
        Dim mEnabled As Boolean = False
        If Not mFormula Is Nothing Then
            mEnabled = mFormula.AccessAchieved >= QDeAccess.Change
            oKey9.Enabled = mEnabled
            oKey8.Enabled = mEnabled
            oKey7.Enabled = mEnabled
            oKey6.Enabled = mEnabled
            oKey5.Enabled = mEnabled
            oKey4.Enabled = mEnabled
            oKey3.Enabled = mEnabled
            oKey2.Enabled = mEnabled
            oKey1.Enabled = mEnabled
            oKey0.Enabled = mEnabled
            oKeyBracketLeft.Enabled = mEnabled
            oKeyBracketRight.Enabled = mEnabled
            oKeyDot.Enabled = mEnabled
            oKeyComma.Enabled = mEnabled
            oKeyAdd.Enabled = mEnabled
            oKeySubtract.Enabled = mEnabled
            oKeyMultiply.Enabled = mEnabled
            oKeyDivide.Enabled = mEnabled
            oKeyPotenz.Enabled = mEnabled
            oKeyUser1.Enabled = mEnabled
            oKeyUser2.Enabled = mEnabled
            ' A read-only edit control also makes the KeyPress handler swallow every character.
            oEditControl.ReadOnly = Not mEnabled
        End If
    End Sub

    Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
            'InP UI there is something, which takes the real control cursor.
            'therefore we set the cursor of the real control as well, as of all childs
            'if we set them to the same value (the default) we may have a problem
            Me.oDoubleTree.Cursor = Value
            Me.oEditControl.Cursor = Value
        End Set
    End Property

#End Region

#Region "Underlying Object"
    ''' <summary>
    ''' Declared WithEvents so Reloaded reaches the handler below, and assigning a new value moves
    ''' that subscription to the new object.
    ''' </summary>
    Private WithEvents mFormula As QDbFormula
    Private Sub ReloadFromServerHandler(ByVal iSender As QDbElement, ByVal ie As QDaEventArgs) Handles mFormula.Reloaded
        ' Reassigning through the property rather than the field refreshes the edit control and
        ' rebinds the keypad to the reloaded object's tokens.
        Formula = CType(iSender, QDbFormula)

    End Sub

#End Region

#Region "Acces to member Objects"
    Public ReadOnly Property Tokens() As QDcFormulaToken
        Get
            ' A formula must be set, since this reads through mFormula directly.
            Return mFormula.Tokens
        End Get
    End Property

    Public ReadOnly Property EditControl() As QDiEditControl
        Get
            Return oEditControl
        End Get
    End Property

    Public Property LeftTree() As QDuHeaderTree
        Get
            Return oDoubleTree.LeftTree
        End Get
        Set(ByVal Value As QDuHeaderTree)
            oDoubleTree.LeftTree = Value
        End Set
    End Property

    Public Property RightTree() As QDuHeaderTree
        Get
            Return oDoubleTree.RightTree
        End Get
        Set(ByVal Value As QDuHeaderTree)
            oDoubleTree.RightTree = Value
        End Set
    End Property
    Public Property Formula() As QDbFormula
        Get
            Return mFormula
        End Get
        Set(ByVal Value As QDbFormula)
            mFormula = Value
            ' The edit control receives the formula before InitButtons binds the keys to it and
            ' recalculates the enabled state.
            oEditControl.Formula = mFormula

            InitButtons()
        End Set
    End Property

    Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            Return oEventDispatcher
        End Get
    End Property

    Public Sub Clear()
        ' Setting the WithEvents field to Nothing also stops Reloaded handling, and the edit
        ' control keeps whatever formula it was last given.
        mFormula = Nothing
    End Sub
#End Region

#Region "Handles"

    ''' <summary>
    ''' Handles keys that are not routed through KeyPress: period or numpad decimal and comma insert
    ''' separator tokens, and Backspace and Delete remove tokens. The access check reads Formula, so
    ''' a formula must be set. e.Handled is set to True for every key, whether or not the key was
    ''' acted on.
    ''' </summary>
    Private Sub EditControlKeyDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles oEditControl.KeyDown

        If Not e.Handled AndAlso Formula.AccessAchieved >= QDeAccess.Change Then
            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.OemPeriod, System.Windows.Forms.Keys.Decimal
                    oKeyDot.Execute()
                Case System.Windows.Forms.Keys.Oemcomma
                    oKeyComma.Execute()
                Case System.Windows.Forms.Keys.Back
                    DeleteToken(Windows.Forms.Keys.Back)
                Case System.Windows.Forms.Keys.Delete
                    DeleteToken(Windows.Forms.Keys.Delete)
                Case Else
                    If QDgDebug.IsDebugUser Then MsgBox(e.KeyCode.ToString)
            End Select
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Maps typed digits, brackets and the four arithmetic signs to their keypad buttons so
    ''' keyboard input follows the same path as clicks. There is no branch for "." or ",", so those
    ''' are inserted once, by the key-down handler. Other characters reach Exit Sub with e.Handled
    ''' unchanged.
    ''' </summary>
    Private Sub EditControlKeyPressHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles oEditControl.KeyPress
        If oEditControl.ReadOnly Then
            e.Handled = True
            Exit Sub
        End If
        If e.KeyChar = "0" Then
            oKey0.Execute()
        ElseIf e.KeyChar = "1" Then
            oKey1.Execute()
        ElseIf e.KeyChar = "2" Then
            oKey2.Execute()
        ElseIf e.KeyChar = "3" Then
            oKey3.Execute()
        ElseIf e.KeyChar = "4" Then
            oKey4.Execute()
        ElseIf e.KeyChar = "5" Then
            oKey5.Execute()
        ElseIf e.KeyChar = "6" Then
            oKey6.Execute()
        ElseIf e.KeyChar = "7" Then
            oKey7.Execute()
        ElseIf e.KeyChar = "8" Then
            oKey8.Execute()
        ElseIf e.KeyChar = "9" Then
            oKey9.Execute()
        ElseIf e.KeyChar = "(" Then
            oKeyBracketLeft.Execute()
        ElseIf e.KeyChar = ")" Then
            oKeyBracketRight.Execute()
        ElseIf e.KeyChar = "+" Then
            oKeyAdd.Execute()
        ElseIf e.KeyChar = "-" Then
            oKeySubtract.Execute()
        ElseIf e.KeyChar = "*" Then
            oKeyMultiply.Execute()
        ElseIf e.KeyChar = "/" Then
            oKeyDivide.Execute()
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Backspace deletes the selected nodes if any exist, otherwise the current view token. Delete
    ''' uses the selection only when more than one node is selected. Otherwise it goes by the edit
    ''' position: at "on" it deletes the current token, and at any other defined position it deletes
    ''' the next token in Root.TokenViews, skipping one empty token. For example, with [A, Empty, B]
    ''' and the cursor beside A, iPos is 0, index 1 is Empty, so B at index 2 is deleted. With [A,
    ''' Empty], 0 + 2 &gt;= 2 and nothing is deleted.
    ''' </summary>
    Private Sub DeleteToken(ByVal iKey As Windows.Forms.Keys)
        Dim iPos As Integer = -1
        Dim mViewTokenNeighbor As QDbViewToken = Nothing
        Select Case iKey
            Case Windows.Forms.Keys.Back
                mViewTokens.Clear()
                If oEditControl.SelectedViewNodes(False).Count > 0 Then
                    mViewTokens.AddRange(oEditControl.SelectedViewNodes(False), False)
                Else
                    If Not oEditControl.mViewToken Is Nothing Then
                        mViewTokens.Add(oEditControl.mViewToken, False)
                    Else
                        Exit Sub
                    End If
                End If
                If mViewTokens.Count <= 0 Then Exit Sub
            Case Windows.Forms.Keys.Delete
                mViewTokens.Clear()
                ' A single selected node is not used here, so Delete then goes by the cursor token
                ' and the edit position instead.
                If oEditControl.SelectedViewNodes(False).Count > 1 Then
                    mViewTokens.AddRange(oEditControl.SelectedViewNodes(False), False)
                Else
                    If (oEditControl.mViewToken Is Nothing) OrElse (Formula.EditPosition = QDeEditPosition.undefined) Then Exit Sub
                    If Formula.EditPosition = QDeEditPosition.on Then
                        mViewTokens.Add(oEditControl.mViewToken, False)
                    Else
                        ' The neighbour is found by position in the root's token views, and the
                        ' method exits if the current token is not in that list or is the last
                        ' one.
                        iPos = oEditControl.Root.TokenViews.IndexOf(oEditControl.mViewToken)
                        If iPos = -1 Then Exit Sub
                        If iPos + 1 >= oEditControl.Root.TokenViews.Count Then Exit Sub
                        mViewTokenNeighbor = CType(oEditControl.Root.TokenViews.Item(iPos + 1), QDbViewToken)
                        If TypeOf mViewTokenNeighbor.Token Is QDbFormulaTokenEmpty Then
                            If iPos + 2 >= oEditControl.Root.TokenViews.Count Then Exit Sub
                            mViewTokenNeighbor = CType(oEditControl.Root.TokenViews.Item(iPos + 2), QDbViewToken)
                            mViewTokens.Add(mViewTokenNeighbor, False)
                        Else
                            mViewTokens.Add(mViewTokenNeighbor, False)
                        End If
                    End If
                End If
                If mViewTokens.Count <= 0 Then Exit Sub
        End Select

        ' The context ties the collected tokens to the formula-edit area. The command is then
        ' looked up by name for this control's command manager, cast to the delete-token type and
        ' executed.
        mCommandContext = New QDbCommandContext(QDeAreaType.FormulaEdit, mViewTokens)
        mCommandManager = QDgGlobal.CommandManager(Me)
        mCommandDeleteToken = CType(mCommandManager.CommandGet("DeleteToken", mCommandContext), QDbCommandDeleteToken)
        mCommandManager.DoExecuteCommand(mCommandDeleteToken)
    End Sub


#End Region

    ''' <summary>
    ''' This is the debug-only button, visible only to debug users. It deletes the current view
    ''' token through the same "DeleteToken" command, using local variables that shadow the class
    ''' fields of the same names.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim iTockens As QDcFormulaToken
        iTockens = Formula.Tokens
        Dim mToken As QDbFormulaToken
        For Each mToken In iTockens
        Next
        If Not oEditControl.mViewToken Is Nothing Then
            Dim mCommandManager As QDbCommandManager
            mCommandManager = QDgGlobal.CommandManager(Me)
            Dim mCommandContext As QDbCommandContext
            Dim mCommandAddText As QDbCommandDeleteToken
            Dim mViewTokens As New QDcView(QDgGlobal.DisplayClassAndMethod())
            mViewTokens.Add(oEditControl.mViewToken, False)
            mCommandContext = New QDbCommandContext(QDeAreaType.FormulaEdit, mViewTokens)
            mCommandAddText = CType(mCommandManager.CommandGet("DeleteToken", mCommandContext), QDbCommandDeleteToken)
            mCommandManager.DoExecuteCommand(mCommandAddText)
        End If

    End Sub
End Class

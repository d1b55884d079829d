' Shows a formula as a single line of text in a Syncfusion edit control and keeps that text in
' step with the formula's token model. Setting Formula builds a display tree whose TokenViews run
' index for index with mFormula.Tokens. Assigning that tree to Root triggers RedrawFormulaLine,
' which rebuilds the text, records each token's text position, restores the caret or highlight,
' and parses the tokens to underline errors. Arrow keys, mouse clicks, mouse drags and drag-over
' map caret offsets back to view tokens. They then update two parallel selections, mSelectedViews
' and mFormula.SelectedTokens, raise ItemSelectionChanged and ask QDbViewManager to redisplay.
Imports com.sap.bi.et.BExCommon.FormulaParser
Imports com.sap.bi.et.common.appl
Imports Syncfusion.Windows.Forms
Imports System.ComponentModel
Imports Syncfusion.Windows.Forms.Edit
Partial Friend Class QDiEditControl
    Implements IQDViewControl
    '***************************************************************************
    '********************* constants *******************************************
    '***************************************************************************
    Private Const mConfigFileName As String = ".QDiEditControlConfig.xml"
    Private Const mConfigName As String = "Formula"
    Private Const mConfigDebugName As String = "FormulaDebug"
    '***************************************************************************
    '********************* methods *********************************************
    '***************************************************************************
    Public Sub New()
        ' The language configuration is loaded first so that the display switches that follow are
        ' applied to the configured editor rather than being reset by it.
        MyBase.New()
        WordWrap = True
        LoadConfiguration("default_language")
        SetEncoding(System.Text.Encoding.UTF8)
        ShowOutliningCollapsers = False
        ShowLineNumbers = False
        ShowSelectionMargin = False
        ShowHorizontalScroller = False
        ShowHorizontalSplitters = False
        ShowVerticalSplitters = False
        SaveOnClose = False
    End Sub
    ''' <summary>
    ''' Loads the editor configuration from an embedded resource named after this type's namespace
    ''' plus the config file suffix. LoadConfigFile is cleared before opening the stream. If the
    ''' resource is absent, nothing is opened, but ApplyConfiguration still runs with the requested
    ''' name.
    ''' </summary>
    Private Sub LoadConfiguration(ByVal iConfigName As String)
        Dim lStream As System.IO.Stream = Nothing
        lStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(Me.GetType().Namespace & mConfigFileName)
        LoadConfigFile = False
        If Not lStream Is Nothing Then
            Configurator.Open(lStream)
            lStream.Close()
        End If
        ApplyConfiguration(iConfigName)
    End Sub

    ' ====== Attributes =======================================================
    <DefaultValue(True)> _
    Public Overloads Property WordWrap() As Boolean
        Get
            ' Hides the base property only to attach DefaultValue(True), which matches the
            ' constructor, so the designer does not serialize the default.
            Return MyBase.WordWrap
        End Get
        Set(ByVal Value As Boolean)
            MyBase.WordWrap = Value
        End Set
    End Property
    ''' <summary>
    ''' View token of the current formula token, set during RedrawFormulaLine; OnDragOver also
    ''' overwrites it and compares against it to avoid re-marking the same token on every drag-over
    ''' tick.
    ''' </summary>
    Public mViewToken As QDbViewToken
    ''' <summary>
    ''' Formula being edited; its Tokens, CurrentToken, EditPosition and SelectedTokens are read and
    ''' written by every navigation and redraw method here.
    ''' </summary>
    Private WithEvents mFormula As QDbFormula = Nothing
    ''' <summary>
    ''' Display tree for mFormula; its TokenViews are looked up with indexes taken from
    ''' mFormula.Tokens, so both lists must stay the same length and order.
    ''' </summary>
    Private mRoot As QDbViewToken = Nothing
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Root() As QDbViewToken
        Get
            Return mRoot
        End Get
        Set(ByVal Value As QDbViewToken)
            ' Compared by reference: assigning the same root again does nothing, and assigning
            ' Nothing stores it without redrawing.
            If Not (Value Is mRoot) Then
                mRoot = Value
                If Not mRoot Is Nothing Then
                    ' Gives the root a back-reference to this control before the text is rebuilt
                    ' from its views.
                    mRoot.EditControl = Me
                    RedrawFormulaLine()
                End If
            End If
        End Set
    End Property
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Formula() As QDbFormula
        Get
            Return mFormula
        End Get
        Set(ByVal Value As QDbFormula)
            ' Always stored, even when Nothing. A non-null formula is converted to a FormulaEdit
            ' display tree, and the redraw happens only if Root receives a different object.
            mFormula = Value
            If Not mFormula Is Nothing Then
                Root = mFormula.Tokens.ToDisplay(QDeAreaType.FormulaEdit)
            End If
        End Set
    End Property

    <DefaultValue(GetType(QDeTechnicalNamePresentation), "Text")> _
    Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            ' Redraws only on an actual change, because token text and start positions depend on
            ' this presentation.
            If Not mTechnicalNamePresentation.Equals(Value) Then
                mTechnicalNamePresentation = Value
                RedrawFormulaLine()
            End If
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DisplayContext() As QDbDisplayContext Implements IQDViewControl.DisplayContext
        Get
            ' Requires Root to be set; the context is taken from the root view rather than held by
            ' the control.
            Return Root.DisplayContext
        End Get
    End Property

#Region "Selection"

#Region "SelectView"

    Public Overloads Function EnsureVisible(ByVal iViews As QDcView) As Boolean Implements IQDViewControl.EnsureVisible
    End Function

    Private Function IQDViewControl_Focused() As Boolean Implements IQDViewControl.Focused
        ' Exposes the control's own focus state through the interface member.
        Return Me.Focused
    End Function


#End Region

#Region "SelectView EventHandlers"
    Public Event ItemAfterEdit As IQDViewControl.ItemAfterEditEventHandler Implements IQDViewControl.ItemAfterEdit
    Public Event ItemBeforeEdit As IQDViewControl.ItemBeforeEditEventHandler Implements IQDViewControl.ItemBeforeEdit
    Public Event ItemDoubleClick As IQDViewControl.ItemDoubleClickEventHandler Implements IQDViewControl.ItemDoubleClick
    Public Event ItemDrag As IQDViewControl.ItemDragEventHandler Implements IQDViewControl.ItemDrag
    Public Event ItemDragDrop As IQDViewControl.ItemDragDropEventHandler Implements IQDViewControl.ItemDragDrop
    Protected Overridable Sub OnItemDragDrop(ByVal iE As QDaDragDropEventArgs)
        ' Raised from OnDragDrop with the arguments that were built during the last OnDragOver.
        RaiseEvent ItemDragDrop(Me, iE)
    End Sub
    Public Event ItemDragOver As IQDViewControl.ItemDragOverEventHandler Implements IQDViewControl.ItemDragOver
    Protected Overridable Sub OnItemDragOver(ByVal iE As QDaDragDropEventArgs)
        RaiseEvent ItemDragOver(Me, iE)
    End Sub
    Public Event ItemSelectionChanged As IQDViewControl.ItemSelectionChangedEventHandler Implements IQDViewControl.ItemSelectionChanged
    Protected Overridable Sub OnItemSelectionChanged()
        ' Raised after every keyboard or mouse change to the current token or selection, and
        ' before the redisplay is requested.
        RaiseEvent ItemSelectionChanged(Me, EventArgs.Empty)
    End Sub
    Public Event ItemTextChanged As IQDViewControl.ItemTextChangedEventHandler Implements IQDViewControl.ItemTextChanged
    Public Event ItemTextValidate As IQDViewControl.ItemTextValidateEventHandler Implements IQDViewControl.ItemTextValidate

#End Region

#Region "SelectView Properties"
    ''' <summary>
    ''' View-side selection, kept parallel to mFormula.SelectedTokens. It is cleared and rebuilt in
    ''' token order by RedrawFormulaLine, so its first and last entries bound the highlighted range.
    ''' </summary>
    Private mSelectedViews As New QDcView(QDgGlobal.DisplayClassAndMethod + "- SelectedViews")
    ''' <summary>
    ''' Created on each drag-over and reused by OnDragDrop, so a drop depends on a preceding
    ''' drag-over having filled it.
    ''' </summary>
    Private mDragDropEventArgs As QDaDragDropEventArgs
    ''' <summary>
    ''' Button captured at mouse down; _OnMouseDown uses it to keep a multi-selection on right
    ''' click.
    ''' </summary>
    Private mMouseButton As System.Windows.Forms.MouseButtons = MouseButtons.None
    ''' <summary>
    ''' Mouse-down point, used as the fixed start of drag selection in _OnMouseMove.
    ''' </summary>
    Private mX_Down As Integer
    Private mY_Down As Integer
    ''' <summary>
    ''' Latest mouse position during a left-button drag, used as the moving end of the selection.
    ''' </summary>
    Private mX_Up As Integer
    Private mY_Up As Integer
    Private mOffset As Long
    Private mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Text
    ''' <summary>
    ''' Direction of the first shifted arrow press in a selection gesture. Later presses in the same
    ''' direction grow the selection, and presses in the opposite direction shrink it.
    ''' </summary>
    Private mFirstShiftKey As System.Windows.Forms.Keys = Keys.None
    ''' <summary>
    ''' Net number of shifted arrow steps in the first direction; zero means the next shifted arrow
    ''' starts a new gesture. Pressing Shift itself resets it.
    ''' </summary>
    Private mShiftCounter As Integer = 0
    Private lContextMenu As System.Windows.Forms.ContextMenu
    ''' <summary>
    ''' Gates only RefreshControl; the Root, Formula and TechnicalNamePresentation setters redraw
    ''' regardless of this flag.
    ''' </summary>
    Public IsRedrawAllowed As Boolean = False

    Private ReadOnly Property IQDViewControl_Root() As IQDView Implements IQDViewControl.Root
        Get
            ' Returns the typed Root through the interface's IQDView member.
            Return Root
        End Get
    End Property

    Public Function SelectedViewNodes(ByVal iIsDragDrop As Boolean) As QDcView Implements IQDViewControl.SelectedViewNodes
        ' Returns the live internal selection collection, whatever iIsDragDrop is, so callers that
        ' modify it change this control's selection.
        Return mSelectedViews
    End Function

    Public Property SelectedViews() As System.Collections.ArrayList Implements IQDViewControl.SelectedViews
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
        End Set
    End Property
#End Region

#End Region

#Region "OnEvents"

    ''' <summary>
    ''' Handles caret keys itself and leaves editing keys to the editor. The control is disabled and
    ''' layout is suspended while Left or Right moves CurrentToken and EditPosition and updates both
    ''' selections. The base handler still runs at the end with whatever Handled value was set.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim lKeyNav As QDbFormulaToken = Nothing
        Dim lKeyEmptyNav As QDbFormulaTokenEmpty = Nothing
        Dim lViewLast As IQDView = Nothing
        Dim lViewNav As IQDView = Nothing
        Dim lTokenIndex As Integer = 0

        ' Starts as handled, so any key not listed below reaches the base handler already marked
        ' handled.
        e.Handled = True
        SuspendLayout()
        Enabled = False
        If e.KeyCode = Keys.Decimal OrElse e.KeyCode = Keys.Oemcomma OrElse e.KeyCode = Keys.OemPeriod Then
            ' Decimal separators, Backspace and Delete are left unhandled so the base editor
            ' processes them.
            e.Handled = False
        ElseIf e.KeyCode = Keys.Back Then
            e.Handled = False
        ElseIf e.KeyCode = Keys.Delete Then
            e.Handled = False
        ElseIf e.KeyCode = Keys.ShiftKey Then
            ' Pressing Shift alone starts a fresh selection gesture; the next shifted arrow
            ' records its direction.
            mShiftCounter = 0
            e.Handled = True
        ElseIf e.KeyCode = Keys.Left Then
            ' If the current token is first, or is not found (index -1), Left does nothing.
            lTokenIndex = mFormula.Tokens.IndexOf(mFormula.CurrentToken)
            If lTokenIndex > 0 Then
                ' From "on", the caret moves to the previous token. Without Shift it lands after
                ' it; with Shift the previous token becomes highlighted.
                Select Case mFormula.EditPosition
                    Case QDeEditPosition.on
                        lKeyNav = mFormula.Tokens.Item(lTokenIndex - 1)
                        If e.Shift Then
                            mFormula.EditPosition = QDeEditPosition.on
                        Else
                            mFormula.EditPosition = QDeEditPosition.after
                        End If
                    ' From "after", an empty placeholder with a parent is replaced by its parent,
                    ' and the index is stepped back one. Functions and non-value operands switch
                    ' to "on" in place; other tokens move to the previous token unless Shift is
                    ' held. Example: for A + B with the caret after operand B, the first Left
                    ' highlights B, and the next Left puts the caret after "+".
                    Case QDeEditPosition.after
                        lKeyNav = mFormula.CurrentToken
                        If TypeOf lKeyNav Is QDbFormulaTokenEmpty Then
                            lKeyEmptyNav = lKeyNav
                            If Not lKeyEmptyNav.ParentToken Is Nothing Then
                                lKeyNav = lKeyEmptyNav.ParentToken
                                lTokenIndex = lTokenIndex - 1
                            End If
                        End If
                        If lKeyNav.TokenType(False) = QDeTokenType.FUNCTION Then
                            mFormula.EditPosition = QDeEditPosition.on
                        ElseIf lKeyNav.TokenType(False) = QDeTokenType.OPERAND Then
                            If TypeOf lKeyNav.ModelObject Is QDbValue Then
                                If e.Shift Then
                                    mFormula.EditPosition = QDeEditPosition.on
                                Else
                                    lKeyNav = mFormula.Tokens.Item(lTokenIndex - 1)
                                    mFormula.EditPosition = QDeEditPosition.after
                                End If
                            Else
                                mFormula.EditPosition = QDeEditPosition.on
                            End If
                        Else
                            If e.Shift Then
                                mFormula.EditPosition = QDeEditPosition.on
                            Else
                                lKeyNav = mFormula.Tokens.Item(lTokenIndex - 1)
                                mFormula.EditPosition = QDeEditPosition.after
                            End If
                        End If
                End Select
                ' The view is found by the token's index, which relies on TokenViews and Tokens
                ' being parallel.
                lViewNav = mRoot.TokenViews.Item(mFormula.Tokens.IndexOf(lKeyNav))

                If e.Shift Then
                    ' At the start of a shifted gesture, an "on" position seeds the selection with
                    ' the current non-empty token. An "after" position starts from an empty
                    ' selection instead.
                    If mShiftCounter = 0 Then
                        mFirstShiftKey = Keys.Left
                        If mFormula.EditPosition = QDeEditPosition.on Then
                            If Not mFormula.SelectedTokens.Contains(mFormula.CurrentToken) Then
                                If Not TypeOf mFormula.CurrentToken Is QDbFormulaTokenEmpty Then
                                    mFormula.SelectedTokens.Add(mFormula.CurrentToken)
                                End If
                            End If
                        Else 'if edit position is after, empty nodes arround the current token will be marked, so we don't need to add it to the selection manually
                            mFormula.SelectedTokens.Clear()
                        End If
                    End If
                    ' Shift+Left after a Shift+Right gesture undoes one step. The current token's
                    ' view and token are removed, and the caret target moves one token left.
                    ' Example: Shift+Right twice then Shift+Left leaves the counter at 1 with one
                    ' step removed.
                    Select Case mFirstShiftKey
                        Case Keys.Left
                            mShiftCounter = mShiftCounter + 1
                            If Not mSelectedViews.Contains(lViewNav) Then mSelectedViews.Add(lViewNav, False)
                            If Not mFormula.SelectedTokens.Contains(lKeyNav) AndAlso Not TypeOf lKeyNav Is QDbFormulaTokenEmpty Then
                                mFormula.SelectedTokens.Add(lKeyNav)
                            End If

                        Case Keys.Right
                            mShiftCounter = mShiftCounter - 1
                            lViewLast = mRoot.TokenViews.Item(mFormula.Tokens.IndexOf(mFormula.CurrentToken))
                            If mSelectedViews.Contains(lViewLast) Then
                                mSelectedViews.Remove(lViewLast)
                            End If
                            If mFormula.SelectedTokens.Contains(mFormula.CurrentToken) Then
                                mFormula.SelectedTokens.Remove(mFormula.CurrentToken)
                            End If
                            If lTokenIndex - 1 >= 0 AndAlso mFormula.Tokens.Count > lTokenIndex - 1 Then
                                lKeyNav = mFormula.Tokens.Item(lTokenIndex - 1)
                            End If
                    End Select

                Else
                    ' Without Shift, the selection collapses to the single target; empty
                    ' placeholders are never put into SelectedTokens.
                    mSelectedViews.Clear()
                    mFormula.SelectedTokens.Clear()
                    If Not mSelectedViews.Contains(lViewNav) Then mSelectedViews.Add(lViewNav, False)
                    If Not mFormula.SelectedTokens.Contains(lKeyNav) AndAlso Not TypeOf lKeyNav Is QDbFormulaTokenEmpty Then
                        mFormula.SelectedTokens.Add(lKeyNav)
                    End If
                End If
                ' CurrentToken is updated only after the selection work, because the shrink branch
                ' removes the old current token.
                mFormula.CurrentToken = lKeyNav
                For Each lKeyNav In mFormula.SelectedTokens
                Next
                OnItemSelectionChanged()
                ' Nested within the outer SuspendLayout and balanced by the ResumeLayout below.
                SuspendLayout()
                QDbViewManager.Redisplay(False)
                ResumeLayout()
            End If
            e.Handled = True
        ElseIf e.KeyCode = Keys.Right Then
            ' Right is guarded so that a following token exists; on the last token nothing moves.
            lTokenIndex = mFormula.Tokens.IndexOf(mFormula.CurrentToken)
            If lTokenIndex + 1 < mFormula.Tokens.Count Then
                Select Case mFormula.EditPosition
                    ' From "on" without Shift, the caret goes to the current token's empty
                    ' placeholder when it has one, else stays on the token, with "after" set in
                    ' both cases. With Shift the next token is highlighted.
                    Case QDeEditPosition.on
                        lKeyNav = mFormula.CurrentToken
                        If e.Shift Then
                            mFormula.EditPosition = QDeEditPosition.on
                            lKeyNav = mFormula.Tokens.Item(lTokenIndex + 1)
                        Else
                            If Not lKeyNav.EmptyToken Is Nothing Then
                                lKeyNav = mFormula.CurrentToken.EmptyToken
                            End If
                            mFormula.EditPosition = QDeEditPosition.after
                        End If
                    ' From "after", the next token is highlighted if it is a function or a
                    ' non-value operand, or if Shift is held. Otherwise a non-empty next token
                    ' that has an empty placeholder is replaced by that placeholder with "after".
                    ' If none of these apply, EditPosition stays as it was.
                    Case QDeEditPosition.after
                        lKeyNav = mFormula.Tokens.Item(lTokenIndex + 1)
                        If e.Shift Then
                            mFormula.EditPosition = QDeEditPosition.on
                        ElseIf lKeyNav.TokenType(False) = QDeTokenType.FUNCTION Then
                            mFormula.EditPosition = QDeEditPosition.on
                        ElseIf lKeyNav.TokenType(False) = QDeTokenType.OPERAND Then
                            If TypeOf lKeyNav.ModelObject Is QDbValue Then
                                If Not TypeOf lKeyNav Is QDbFormulaTokenEmpty AndAlso Not lKeyNav.EmptyToken Is Nothing Then
                                    lKeyNav = lKeyNav.EmptyToken
                                End If
                                mFormula.EditPosition = QDeEditPosition.after
                            Else
                                mFormula.EditPosition = QDeEditPosition.on
                            End If
                        ElseIf Not TypeOf lKeyNav Is QDbFormulaTokenEmpty AndAlso Not lKeyNav.EmptyToken Is Nothing Then
                            lKeyNav = lKeyNav.EmptyToken
                            mFormula.EditPosition = QDeEditPosition.after
                        End If
                End Select
                ' Index lookup again relies on Tokens and TokenViews being parallel.
                lViewNav = mRoot.TokenViews.Item(mFormula.Tokens.IndexOf(lKeyNav))
                If e.Shift Then
                    If mShiftCounter = 0 Then
                        mFirstShiftKey = Keys.Right
                        If mFormula.EditPosition = QDeEditPosition.on Then
                            If Not mFormula.SelectedTokens.Contains(mFormula.CurrentToken) Then
                                If Not TypeOf mFormula.CurrentToken Is QDbFormulaTokenEmpty Then
                                    mFormula.SelectedTokens.Add(mFormula.CurrentToken)
                                End If
                            End If
                        Else 'if edit position is after, empty nodes arround the current token will be marked, so we don't need to add it to the selection manually
                            mFormula.SelectedTokens.Clear()
                        End If
                    End If
                    Select Case mFirstShiftKey
                        Case Keys.Right
                            mShiftCounter = mShiftCounter + 1
                            If Not mSelectedViews.Contains(lViewNav) Then mSelectedViews.Add(lViewNav, False)
                            If Not mFormula.SelectedTokens.Contains(lKeyNav) AndAlso Not TypeOf lKeyNav Is QDbFormulaTokenEmpty Then
                                mFormula.SelectedTokens.Add(lKeyNav)
                            End If
                        Case Keys.Left
                            ' Shift+Right after a Shift+Left gesture removes the current token
                            ' from both selections and moves the target one token right.
                            mShiftCounter = mShiftCounter - 1
                            lViewLast = mRoot.TokenViews.Item(mFormula.Tokens.IndexOf(mFormula.CurrentToken))
                            If mSelectedViews.Contains(lViewLast) Then
                                mSelectedViews.Remove(lViewLast)
                            End If
                            If mFormula.SelectedTokens.Contains(mFormula.CurrentToken) Then
                                mFormula.SelectedTokens.Remove(mFormula.CurrentToken)
                            End If
                            If mFormula.Tokens.Count > lTokenIndex + 1 Then
                                lKeyNav = mFormula.Tokens.Item(lTokenIndex + 1)
                            End If
                    End Select

                Else
                    ' Plain Right collapses the selection to the target token, skipping empty
                    ' placeholders in SelectedTokens.
                    mSelectedViews.Clear()
                    mFormula.SelectedTokens.Clear()
                    If Not mSelectedViews.Contains(lViewNav) Then mSelectedViews.Add(lViewNav, False)
                    If Not mFormula.SelectedTokens.Contains(lKeyNav) AndAlso Not TypeOf lKeyNav Is QDbFormulaTokenEmpty Then
                        mFormula.SelectedTokens.Add(lKeyNav)
                    End If
                End If
                mFormula.CurrentToken = lKeyNav
                For Each lKeyNav In mFormula.SelectedTokens
                Next
                OnItemSelectionChanged()
                SuspendLayout()
                QDbViewManager.Redisplay(False)
                ResumeLayout()
            End If
            e.Handled = True
        End If
        ' Re-enables the control only after all selection and redisplay work has finished.
        Enabled = True
        ResumeLayout()
        MyBase.OnKeyDown(e)
    End Sub


    ''' <summary>
    ''' Records the press point and button before selection is computed; _OnMouseMove later uses the
    ''' press point as the drag anchor.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        mX_Down = e.X
        mY_Down = e.Y
        mMouseButton = e.Button
        _OnMouseDown()
    End Sub

    ''' <summary>
    ''' Maps a click to a token and makes it current. A click on an empty placeholder sets "after";
    ''' every other token type, including the fallback, sets "on". Both early exits re-enable the
    ''' control without raising ItemSelectionChanged or redisplaying.
    ''' </summary>
    Private Sub _OnMouseDown()
        Enabled = False
        StopSelection()
        Dim lViewToDisplay As QDbViewToken = Nothing
        Dim lOnOffset As Long = 0
        ' With no views the formula has no current token; GetViewTokenFromOffset would otherwise
        ' index an empty list.
        If Root.TokenViews.Count = 0 Then
            mFormula.CurrentToken = Nothing
            Enabled = True
            Exit Sub
        End If
        ' GetOffset returns -2 left of the text and -1 past its end; GetViewTokenFromOffset turns
        ' these into the first and last views.
        lOnOffset = GetOffset(New System.Drawing.Point(mX_Down, mY_Down))
        lViewToDisplay = GetViewTokenFromOffset(lOnOffset)
        If lViewToDisplay Is Nothing Then
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "no token found from offset", "")
            Enabled = True
            Exit Sub
        End If

        'If a token in right mouse click, the reset of the selected tokens is avoided
        'it is neccessary for the creation of the formulavariable opener.
        If mMouseButton = MouseButtons.Right AndAlso mSelectedViews.Count > 1 AndAlso mSelectedViews.Contains(lViewToDisplay) Then
            mFormula.CurrentToken = lViewToDisplay.Token
            mFormula.EditPosition = QDeEditPosition.on
        Else
            If TypeOf lViewToDisplay.Token Is QDbFormulaTokenEmpty Then
                mFormula.EditPosition = QDeEditPosition.after
            ElseIf TypeOf lViewToDisplay.Token Is QDbFormulaTokenBracketOpen Then
                mFormula.EditPosition = QDeEditPosition.on
            ElseIf TypeOf lViewToDisplay.Token Is QDbFormulaTokenBracketClose Then
                mFormula.EditPosition = QDeEditPosition.on
            ElseIf TypeOf lViewToDisplay.Token Is QDbFormulaTokenComma Then
                mFormula.EditPosition = QDeEditPosition.on
            ElseIf TypeOf lViewToDisplay.ModelObject Is QDbValue Then
                mFormula.EditPosition = QDeEditPosition.on
            ElseIf TypeOf lViewToDisplay.Token Is QDbFormulaTokenDecimalSeparator Then
                mFormula.EditPosition = QDeEditPosition.on
            ElseIf TypeOf lViewToDisplay.ModelObject Is QDbFormulaOperator Then
                mFormula.EditPosition = QDeEditPosition.on
            Else
                ' Problem with GetViewTokenFromOffset Function
                mFormula.EditPosition = QDeEditPosition.on
            End If
            ' A plain click replaces both selections. SelectedTokens is left empty here, and only
            ' the clicked view is recorded.
            mSelectedViews.Clear()
            mSelectedViews.Add(lViewToDisplay, False)
            mFormula.SelectedTokens.Clear()
            mFormula.CurrentToken = lViewToDisplay.Token
        End If
        OnItemSelectionChanged()
        Enabled = True
        SuspendLayout()
        QDbViewManager.Redisplay(False)
        ResumeLayout()
    End Sub


    Protected Overrides Sub OnCursorChanged(ByVal e As EventArgs)
        MyBase.OnCursorChanged(e)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
    End Sub


    ''' <summary>
    ''' Only left-button movement extends a selection; the position is still stored for other
    ''' buttons.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        mX_Up = e.X
        mY_Up = e.Y
        If e.Button = MouseButtons.Left Then
            _OnMouseMove()
        End If
    End Sub

    ''' <summary>
    ''' Turns a left-button drag into a range selection between the press point and the current
    ''' point. Any exception ends the handler silently.
    ''' </summary>
    Private Sub _OnMouseMove()
        Try
            StopSelection()
            Dim lNewSelectedViews As New QDcView(QDgGlobal.DisplayClassAndMethod)
            Dim lViewTokenStart As QDbViewToken = Nothing
            Dim lViewTokenEnd As QDbViewToken = Nothing
            Dim lOffset1 As Long = 0
            Dim lOffset2 As Long = 0
            If Root.TokenViews.Count = 0 Then
                mFormula.CurrentToken = Nothing
                Exit Sub
            End If
            lOffset1 = GetOffset(New System.Drawing.Point(mX_Down, mY_Down))
            lOffset2 = GetOffset(New System.Drawing.Point(mX_Up, mY_Up))
            ' Puts the smaller offset first. The swap also happens when the press point was past
            ' the end (-1), so that end becomes the range's last token. Example: press at -1,
            ' current offset 5 gives a range from 5 to the last token. A current point past the
            ' end is never swapped to the front.
            If (lOffset2 < lOffset1 AndAlso lOffset2 <> -1) OrElse lOffset1 = -1 Then
                Dim lBuffer As Long = lOffset1
                lOffset1 = lOffset2
                lOffset2 = lBuffer
            End If
            lViewTokenStart = GetViewTokenFromOffset(lOffset1)
            lViewTokenEnd = GetViewTokenFromOffset(lOffset2)
            If lViewTokenStart Is Nothing OrElse lViewTokenEnd Is Nothing Then
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "no token found from offset", "")
                Exit Sub
            End If
            ' The candidate range excludes empty placeholders, so IsSameViewSelection compares
            ' only visible tokens.
            lNewSelectedViews.AddRange(GetViewTokens(lViewTokenStart, lViewTokenEnd, False), False)
            ' The selection is replaced only when the drag covers more than one token and the
            ' set of covered non-empty views changes, so moving within the same range
            ' does not redraw.
            If Not IsSameViewSelection(lNewSelectedViews) AndAlso (lViewTokenStart IsNot lViewTokenEnd) Then

                mSelectedViews.Clear()
                mSelectedViews.AddRange(lNewSelectedViews, False)
                mFormula.SelectedTokens.Clear()
                ' SelectedTokens gets the same non-empty range as the views; the drag end becomes
                ' the current token with "on".
                mFormula.SelectedTokens.AddRange(GetTokens(lViewTokenStart, lViewTokenEnd), False)
                mFormula.CurrentToken = lViewTokenEnd.Token
                mFormula.EditPosition = QDeEditPosition.on
                OnItemSelectionChanged()

                SuspendLayout()
                QDbViewManager.Redisplay(False)
                ResumeLayout()

            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        MyBase.OnDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
    End Sub


#Region "help methods"
    ''' <summary>
    ''' Collects views from start to end inclusive, by position in TokenViews. An empty result comes
    ''' back when the start lies after the end. Views whose model object is an empty placeholder are
    ''' added only when iWithEpmptyTokens is True.
    ''' </summary>
    Private Function GetViewTokens(ByVal lStartViewToken As QDbViewToken, _
                                    ByVal lEndViewToken As QDbViewToken, _
                                    ByVal iWithEpmptyTokens As Boolean) As QDcView
        Dim lNewSelectedView As New QDcView(QDgGlobal.DisplayClassAndMethod)
        Dim lStart As Integer = mRoot.TokenViews.IndexOf(lStartViewToken)
        Dim lEnd As Integer = mRoot.TokenViews.IndexOf(lEndViewToken)
        Dim lViewToken As IQDView = Nothing

        While lStart <= lEnd
            lViewToken = mRoot.TokenViews.Item(lStart)
            If TypeOf lViewToken.ModelObject Is QDbFormulaTokenEmpty Then
                If iWithEpmptyTokens Then
                    lNewSelectedView.Add(lViewToken, False)
                End If
            Else
                lNewSelectedView.Add(lViewToken, False)
            End If
            lStart += 1
        End While
        Return lNewSelectedView
    End Function

    ''' <summary>
    ''' Same inclusive walk as GetViewTokens, but returns the underlying formula tokens and always
    ''' skips empty placeholders.
    ''' </summary>
    Private Function GetTokens(ByVal lStartViewToken As QDbViewToken, _
                               ByVal lEndViewToken As QDbViewToken) As QDcFormulaToken
        Dim lNewSelectedToken As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
        Dim lStart As Integer = mRoot.TokenViews.IndexOf(lStartViewToken)
        Dim lEnd As Integer = mRoot.TokenViews.IndexOf(lEndViewToken)
        Dim lViewToken As QDbViewToken = Nothing

        While lStart <= lEnd
            lViewToken = mRoot.TokenViews.Item(lStart)
            If TypeOf lViewToken.ModelObject IsNot QDbFormulaTokenEmpty Then
                lNewSelectedToken.Add(lViewToken.Token)
            End If
            lStart += 1
        End While
        Return lNewSelectedToken
    End Function

    ''' <summary>
    ''' Order-insensitive comparison: same count and every new view already selected.
    ''' </summary>
    Private Function IsSameViewSelection(ByVal iViews As QDcView) As Boolean
        If iViews.Count <> mSelectedViews.Count Then Return False
        For i As Integer = 0 To iViews.Count - 1
            If Not mSelectedViews.Contains(iViews.Item(i)) Then Return False
        Next
        Return True
    End Function
#End Region

#End Region

#Region "Offsets, ViewTokens and so on"

    ''' <summary>
    ''' Converts a client point to a character offset on the single line. A virtual X of 0 gives -2,
    ''' meaning before the text. A virtual position that differs from the physical one, or an X
    ''' equal to Text.Length, gives -1, meaning past the end. If a conversion throws, the exception
    ''' is swallowed and the function falls through to return 0.
    ''' </summary>
    Private Function GetOffset(ByVal iPoint As System.Drawing.Point) As Long
        Dim lVirtualPoint As System.Drawing.Point
        Dim lPhysicalPoint As System.Drawing.Point
        Dim lOffset As Long
        Try
            lVirtualPoint = PointToVirtualPosition(iPoint)
            If lVirtualPoint.X <> 0 Then
                lPhysicalPoint = PointToPhysicalPosition(iPoint)
                If lVirtualPoint.Equals(lPhysicalPoint) Then
                    lOffset = lVirtualPoint.X
                    If lOffset = Text.Length Then
                        lOffset = -1
                    End If
                Else
                    lOffset = -1
                End If
            Else
                lOffset = -2
            End If
            Return lOffset
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resolves GetOffset results to a view: -2 gives the first view, -1 gives the last, and any
    ''' other offset gives the first view whose token hit-tests it. Callers must make sure
    ''' TokenViews is not empty for the special values.
    ''' </summary>
    Private Function GetViewTokenFromOffset(ByVal iOffset As Long) As QDbViewToken
        Dim lViewToken As QDbViewToken = Nothing
        If iOffset = -2 Then
            lViewToken = mRoot.TokenViews.Item(0)
        ElseIf iOffset = -1 Then
            lViewToken = mRoot.TokenViews.Item(mRoot.TokenViews.Count - 1)
        Else
            For Each lViewToken In Root.TokenViews
                If lViewToken.Token.HitTest(iOffset) Then
                    GoTo Found
                End If
            Next
        End If
Found:
        ' When no view has been found and views exist, the last view is used, so a caller gets
        ' Nothing only for an empty list.
        If lViewToken Is Nothing AndAlso Root.TokenViews.Count > 0 Then
            lViewToken = Root.TokenViews.Item(Root.TokenViews.Count - 1)
        End If

        Return lViewToken
    End Function

    ''' <summary>
    ''' Offset convention used by drag-over, which differs from GetOffset. A point at or left of the
    ''' first column gives -1. A point whose virtual and physical X differ gives Text.Length, and
    ''' otherwise the virtual X is returned.
    ''' </summary>
    Private Function OffsetFromMousePosition(ByVal iMousePoint As System.Drawing.Point) As Long
        Dim lMouseVirtualPoint As System.Drawing.Point
        Dim lOffSet As Long
        lMouseVirtualPoint = PointToVirtualPosition(iMousePoint)
        If lMouseVirtualPoint.X > 0 Then
            If PointToPhysicalPosition(iMousePoint).X = lMouseVirtualPoint.X Then
                lOffSet = lMouseVirtualPoint.X
            Else
                lOffSet = Text.Length
            End If
        Else
            lOffSet = -1
        End If
        Return lOffSet
    End Function


#End Region

#Region "RedrawFormulaLine, ParseTokens, UnderlineToken, MarkToken"

    ''' <summary>
    ''' Public redraw entry point that honours IsRedrawAllowed, unlike the property setters.
    ''' </summary>
    Public Sub RefreshControl()
        If IsRedrawAllowed Then
            RedrawFormulaLine()
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the whole line from TokenViews. Each token's StartPos is recorded, cut ranges are
    ''' wrapped with mCutSymbol, and mSelectedViews is rebuilt from CurrentToken and SelectedTokens.
    ''' The text is then set and the caret or highlight restored. Tokens are parsed for errors when
    ''' there is more than one, and the control is refreshed and focused. Nothing happens while
    ''' mRoot or its TokenViews is Nothing.
    ''' </summary>
    Private Sub RedrawFormulaLine()
        Dim lCurPos As Integer
        Dim lViewToken As QDbViewToken
        Dim lText As String = ""
        Dim lFormulaToken As QDbFormulaToken
        Dim lSetCurPosToCurrentToken As Boolean = False

        If Not mRoot Is Nothing AndAlso Not mRoot.TokenViews Is Nothing Then
            ' Attention
            ' The code in this loop will include the line change symbols into the 
            ' text line.
            Enabled = False
            'To delete the Selections and so that the current token in invisible color
            'in the redrawing, the ColorToken Method has to get unselected tokens
            'when there is a new redrawing.
            mSelectedViews.Clear()
            ' The command manager's clipboard decides which views are shown as cut; without a
            ' clipboard in cut state, no cut symbols are written.
            Dim lCmdMngr As QDbCommandManager = QDgGlobal.CommandManager(Me)
            Dim lPreText As String = ""
            ' Added to the caret when the current token is cut, so the caret skips the symbol
            ' written in front of it.
            Dim lCutTokenStartPos As Integer = 0
            ' Acts as a 0/1 flag for being inside a cut range. The first non-empty cut token opens
            ' the range with mCutSymbol, and the first following non-cut token closes it. Example:
            ' A, B, C with only B cut gives A, symbol, B, symbol, C.
            Dim lAlreadyInCutRange As Integer = 0
            mCutViews.Clear()
            mCutTokens.Clear()
            For Each lViewToken In mRoot.TokenViews
                lFormulaToken = lViewToken.Token
                lFormulaToken.TechnicalNamePresentation = TechnicalNamePresentation
                ' StartPos is taken before any prefix symbol, which is why cut tokens later add
                ' mCutSymbol.Length to reach their actual text.
                lFormulaToken.StartPos = lText.Length
                lPreText = ""
                If Not lCmdMngr Is Nothing AndAlso Not lCmdMngr.Clipboard Is Nothing AndAlso lCmdMngr.Clipboard.IsCut Then
                    If lViewToken.IsInClipboard Then
                        If Not mCutViews.Contains(lViewToken) Then
                            mCutViews.Add(lViewToken, False)
                        End If
                        If Not mCutTokens.Contains(lFormulaToken) Then
                            mCutTokens.Add(lFormulaToken)
                        End If

                        If Not TypeOf lFormulaToken Is QDbFormulaTokenEmpty AndAlso lAlreadyInCutRange = 0 Then
                            lPreText = mCutSymbol
                            lAlreadyInCutRange += 1
                        End If

                    ElseIf mCutViews.Count > 0 AndAlso lAlreadyInCutRange > 0 Then
                        lPreText = mCutSymbol
                        lAlreadyInCutRange = 0
                    End If

                End If
                lText += lPreText
                lText += lViewToken.Text
                ' A cut range that runs to the last token is closed after it, since no later token
                ' exists to carry the closing symbol.
                If lViewToken Is mRoot.TokenViews.Item(mRoot.TokenViews.Count - 1) AndAlso mCutViews.Contains(lViewToken) Then
                    lText += mCutSymbol
                End If

                ' The current token's view is kept for drag-over comparison and always counts as
                ' selected.
                If lFormulaToken Is mFormula.CurrentToken Then
                    mViewToken = lViewToken
                    mSelectedViews.Add(mViewToken, False)
                End If
                If mFormula.SelectedTokens.Contains(lFormulaToken) Then
                    If Not mSelectedViews.Contains(lViewToken) Then
                        mSelectedViews.Add(lViewToken, False)
                    End If
                End If
            Next
            Dim lForm As System.Windows.Forms.Form = FindForm()
            Dim lFormAsQDfEditBase As QDfEditBase = Nothing
            If Not lForm Is Nothing Then
                ' The hosting form must be a QDfEditBase, otherwise the cast throws. Its
                ' visibility changes are suppressed while Text is replaced and are then set back
                ' to True.
                lFormAsQDfEditBase = CType(lForm, QDfEditBase)
                lFormAsQDfEditBase.IsVisibleChangeable = False
            End If
            ' Setting Text replaces the editor content in one step; every StartPos recorded above
            ' refers to this string.
            Text = lText
            If Not lFormAsQDfEditBase Is Nothing Then
                lFormAsQDfEditBase.IsVisibleChangeable = True
            End If
            '*******************************************************************
            '************** set cursor *****************************************
            '*******************************************************************
            If Not mFormula.CurrentToken Is Nothing Then
                'Minor version predefined cutsymbol
                If mCutTokens.Contains(mFormula.CurrentToken) Then
                    lCutTokenStartPos = mCutSymbol.Length
                End If
                Select Case mFormula.EditPosition
                        'only a question of compatibilty
                    Case QDeEditPosition.before
                        ' Caret before the token. Example: StartPos 0 leads to column 1 through
                        ' the zero case below.
                        lCurPos = mFormula.CurrentToken.StartPos + lCutTokenStartPos
                        lSetCurPosToCurrentToken = True
                    Case QDeEditPosition.on
                        ' "On" highlights the range from the first to the last entry in
                        ' mSelectedViews instead of placing a bare caret.
                        MarkToken(QDeEditPosition.on)
                    Case QDeEditPosition.after
                        ' Caret just past the token. Example: a token ending at EndPos 4 puts the
                        ' caret at column 5.
                        lCurPos = mFormula.CurrentToken.EndPos + 1 + lCutTokenStartPos
                        lSetCurPosToCurrentToken = True
                End Select
            End If
            'Method logic originally wants to put the CursorPosition to
            'the current Token.
            If lSetCurPosToCurrentToken Then
                ' Position 0 is moved to column 1. Positions beyond the text length leave the
                ' caret where the text assignment put it.
                If lCurPos = 0 Then
                    CurrentPosition = New System.Drawing.Point(1, 1)
                ElseIf lCurPos > 0 AndAlso lCurPos <= Text.Length Then
                    CurrentPosition = New System.Drawing.Point(lCurPos, 1)
                End If
            End If
            '*******************************************************************
            '************** end set cursor *************************************
            '*******************************************************************

            If mFormula.Tokens.Count > 1 Then
                ' Error parsing is skipped for a formula with at most one token.
                ParseTokens()
            End If
            Enabled = True
            Refresh()

            Focus()
        End If
    End Sub


    Private Sub MarkToken(ByVal iViewToken As QDbViewToken, ByVal iEditPosition As QDeEditPosition)
        ' Marks a single view by using it as both ends of the range.
        MarkToken(iViewToken, iViewToken, iEditPosition)
    End Sub
    Private Sub MarkToken(ByVal iStartViewToken As QDbViewToken, _
                         ByVal iEndViewToken As QDbViewToken, _
                         ByVal iEditPosition As QDeEditPosition)
        StopSelection()
        Dim lCurPos As Integer = 0
        Dim lTextOffsetStart As Integer = 0
        Dim lTextOffsetEnd As Integer = 0

        If mCutViews.Contains(iStartViewToken) Then
            lTextOffsetStart = mCutSymbol.Length
        End If
        If mCutViews.Contains(iEndViewToken) Then
            lTextOffsetEnd = mCutSymbol.Length
        End If
        Select Case iEditPosition
            Case QDeEditPosition.before
                lCurPos = iStartViewToken.Token.StartPos + lTextOffsetStart
            Case QDeEditPosition.on
                ' "On" and "after" put the caret in the same place; they differ only in what the
                ' caller does next.
                lCurPos = iEndViewToken.Token.EndPos + 1 + lTextOffsetEnd
            Case QDeEditPosition.after
                lCurPos = iEndViewToken.Token.EndPos + 1 + lTextOffsetEnd
        End Select
        If lCurPos <= Text.Length Then
            CurrentPosition = New System.Drawing.Point(lCurPos, 1)
        Else
            CurrentPosition = New System.Drawing.Point(Text.Length, 1)
        End If
        Try
            ' Selection errors are swallowed so a stale token position cannot break a redraw.
            SetSelection(iStartViewToken.Token.StartPos + lTextOffsetStart + 1, 1, _
                         iEndViewToken.Token.EndPos + 1 + lTextOffsetEnd, 1)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Uses the first and last selected views as range ends, which span leftmost to rightmost
    ''' because RedrawFormulaLine adds views in token order.
    ''' </summary>
    Private Sub MarkToken(ByVal iEditPosition As QDeEditPosition)
        Dim lViewTokenLeft As QDbViewToken = Nothing
        Dim lViewTokenRight As QDbViewToken = Nothing
        If mSelectedViews.Count > 0 Then
            lViewTokenLeft = mSelectedViews.Item(0)
            lViewTokenRight = mSelectedViews.Item(mSelectedViews.Count - 1)
            MarkToken(lViewTokenLeft, lViewTokenRight, iEditPosition)
        End If
    End Sub
    Private Sub UnderlineToken(ByVal iViewToken As QDbViewToken)
        Try
            Dim lStart As Syncfusion.Windows.Forms.Edit.Utils.CoordinatePoint = Nothing
            Dim lEnd As Syncfusion.Windows.Forms.Edit.Utils.CoordinatePoint = Nothing
            Dim lFormat As Syncfusion.Windows.Forms.Edit.Interfaces.ISnippetFormat = Nothing
            Dim lTextOffset As Integer = 0
            If mCutViews.Contains(iViewToken) Then
                lTextOffset = mCutSymbol.Length
            End If
            ' Minor version new Parser method had to be added 
            lStart = CType(Parser, Syncfusion.Windows.Forms.Edit.Implementation.Parser.LexemParser).GetCoordinatePoint(1, iViewToken.Token.StartPos + 1 + lTextOffset)
            lEnd = CType(Parser, Syncfusion.Windows.Forms.Edit.Implementation.Parser.LexemParser).GetCoordinatePoint(1, iViewToken.Token.EndPos + 1 + lTextOffset)
            lFormat = RegisterUnderlineFormat(System.Drawing.Color.Red, CType(5, Syncfusion.Windows.Forms.Edit.Enums.UnderlineStyle), CType(1, Syncfusion.Windows.Forms.Edit.Enums.UnderlineWeight))
            SetUnderline(lStart, lEnd, lFormat)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Validates the formula and sets mFormula.IsCorrect. Error tokens already present are
    ''' underlined first. The remaining non-empty tokens are merged, converted to parser symbols and
    ''' parsed, and a syntax error underlines the offending token. If no symbols are produced, no
    ''' parse happens and the formula is marked correct.
    ''' </summary>
    Private Sub ParseTokens()
        Try
            Dim lTokens As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
            Dim lNavToken As QDbFormulaToken = Nothing
            Dim i As Integer = 0
            Dim lSymbols As System.Collections.ArrayList = Nothing
            Dim lParser As com.sap.bi.et.BExCommon.FormulaParser.Parser = Nothing
            Dim lASTRootSymbol As SYMBOL = Nothing
            Dim lTokenParser As TOKEN = Nothing
            Dim lTokenError As QDbFormulaToken = Nothing
            Dim lErrorIndex As Integer = -1
            While i < mFormula.Tokens.Count
                lNavToken = mFormula.Tokens.Item(i)
                If Not TypeOf lNavToken Is QDbFormulaTokenEmpty Then lTokens.Add(lNavToken)
                If TypeOf lNavToken Is QDbFormulaTokenError Then
                    ' The index in mFormula.Tokens is also used for TokenViews, relying on the two
                    ' lists being parallel.
                    lErrorIndex = mFormula.Tokens.IndexOf(lNavToken)
                    If Not Root Is Nothing AndAlso Root.TokenViews.Count > 0 Then
                        UnderlineToken(Root.TokenViews.Item(lErrorIndex))
                    End If
                End If
                i += 1
            End While
            ' Parsing works on the merged token list, so an error may point to a merged token
            ' rather than to a displayed one.
            lTokens = QDbFormulaToken.MeltTokens(lTokens)
            lSymbols = mFormula.ToParseTokens(lTokens)
            If Not lSymbols Is Nothing Then
                lParser = New FormulaParser.syntax
                lASTRootSymbol = lParser.Parse(lSymbols)
            End If
            If TypeOf lASTRootSymbol Is com.sap.bi.et.BExCommon.FormulaParser.error Then
                mFormula.IsCorrect = False
                ' The error symbol carries the token where parsing failed.
                lTokenParser = CType(CType(lASTRootSymbol, com.sap.bi.et.BExCommon.FormulaParser.error).sym, TOKEN)
                ' When parsing fails only at end of input, the last symbol on the parse stack is
                ' resolved to a concrete token so that the underline lands on real text.
                If TypeOf lTokenParser Is com.sap.bi.et.BExCommon.FormulaParser.EOF Then
                    Dim lTopStack As ParseStackEntry = lParser.GetTopOfStack()
                    If Not lTopStack Is Nothing Then
                        lTokenParser = ResolveError(lTopStack.m_value)
                    End If
                End If
                If Not lTokenParser Is Nothing Then
                    lTokenError = lTokenParser.TokenSource
                    ' A value error source is replaced by its first sub-token, since only
                    ' sub-tokens are found by IndexOf in mFormula.Tokens.
                    If TypeOf lTokenError.ModelObject Is QDbValue AndAlso lTokenError.Tokens.Count > 0 Then
                        lTokenError = lTokenError.Tokens.Item(0)
                    End If
                    lErrorIndex = mFormula.Tokens.IndexOf(lTokenError)
                End If
                If lErrorIndex <> -1 Then
                    If Not Root Is Nothing AndAlso Root.TokenViews.Count > 0 Then
                        UnderlineToken(Root.TokenViews.Item(lErrorIndex))
                    End If
                Else
                    Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "error token not found (lErrorIndex = -1)", "")
                End If
            Else
                mFormula.IsCorrect = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Descends through the topmost child of each symbol until it reaches a token. Nothing is
    ''' returned when the top child is not a symbol.
    ''' </summary>
    Private Function ResolveError(ByVal iSymbol As SYMBOL) As TOKEN
        Dim lTokenParser As TOKEN = Nothing
        If TypeOf iSymbol Is TOKEN Then
            lTokenParser = CType(iSymbol, TOKEN)
        ElseIf TypeOf iSymbol.kids.Top Is SYMBOL Then
            lTokenParser = ResolveError(CType(iSymbol.kids.Top, SYMBOL))
        End If
        Return lTokenParser
    End Function

#End Region

#Region "Drag and Drop"
    Protected Overrides Sub OnDragEnter(ByVal iE As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragEnter(iE)
    End Sub

    ''' <summary>
    ''' Effect starts as None and stays None when the pointer is left of the text (offset -1), in
    ''' which case the caret goes to the start. Otherwise the token under the pointer is found, and
    ''' the ItemDragOver handler decides the effect.
    ''' </summary>
    Protected Overrides Sub OnDragOver(ByVal iE As System.Windows.Forms.DragEventArgs)
        ' Minor version : To avoid DragDropEvent is called all the time
        MyBase.OnDragOver(iE)
        StopSelection()
        iE.Effect = DragDropEffects.None
        Dim lOffset As Long
        Dim lBool As Boolean = False
        Dim lViewToken As QDbViewToken = Nothing
        lOffset = OffsetFromMousePosition(PointToClient(New System.Drawing.Point(iE.X, iE.Y)))
        If lOffset = -1 Then
            CurrentPosition = New System.Drawing.Point(0, 0)
            Exit Sub
        End If

        ' lViewToken is always Nothing at this point, so the token is always looked up from the
        ' offset.
        If lViewToken Is Nothing Then
            lViewToken = GetViewTokenFromOffset(lOffset)
        End If

        If lViewToken Is Nothing Then
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "no token found from offset", "")
            Exit Sub
        End If

        ' Get tokens by offset
        ' if existing tokens are next to each other and the next token is visible,
        ' no mark will be set in editcontrol, only the cursor is anonnymous directing
        ' to a token.
        Dim lOffsetText As Long = lOffset
        Dim lMousePosText As New System.Drawing.Point(lOffsetText, 1)

        ' First mark oder new Cursor replace
        Select Case lViewToken.Token.TokenType(False)
            Case QDeTokenType.FUNCTION
                lBool = True
            Case QDeTokenType.OPERAND
                If Not TypeOf lViewToken.ModelObject Is QDbValue Then
                    lBool = True
                End If
        End Select

        ' The highlight changes only when the pointer moves to a different token, avoiding
        ' repeated selection on every drag-over tick.
        If mViewToken IsNot lViewToken Then
            mViewToken = lViewToken
            If lBool Then
                MarkToken(mViewToken, QDeEditPosition.on)
            Else
                SelectionCancel()
            End If
        End If

        ' These arguments are kept for OnDragDrop; the handler's chosen effect is passed back to
        ' the drag source.
        mDragDropEventArgs = New QDaDragDropEventArgs(lViewToken)
        mDragDropEventArgs.KeyState = iE.KeyState
        mDragDropEventArgs.AllowedDragDropEffects = iE.AllowedEffect
        OnItemDragOver(mDragDropEventArgs)
        iE.Effect = mDragDropEventArgs.DragDropEffect
    End Sub


    Protected Overrides Sub OnDragDrop(ByVal iE As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragDrop(iE)
        ' A drop always targets the item under the pointer, as found by the last drag-over.
        mDragDropEventArgs.DropPosition = QDeRelativePositions.OnItem
        OnItemDragDrop(mDragDropEventArgs)
        Focus()
    End Sub

    Protected Overrides Sub OnDragLeave(ByVal iE As System.EventArgs)
        MyBase.OnDragLeave(iE)
    End Sub

#End Region

#Region "inherited methods - not jet used and jet to be analyzed"

    ''' <summary>
    ''' Applies mFont to the configurator's default language and to each of its lexems, so all token
    ''' formats share one font.
    ''' </summary>
    Private Sub SetFormat()
        Dim lLanguage As Syncfusion.Windows.Forms.Edit.Implementation.Config.ConfigLanguage = Configurator.DefaultLanguage
        lLanguage.Format.Font = mFont
        For Each lLexem As Syncfusion.Windows.Forms.Edit.Implementation.Config.ConfigLexem In lLanguage.Lexems
            lLexem.Format.Font = mFont
        Next

    End Sub
#End Region

#Region "variables"

#Region "variables for cut"
    ''' <summary>
    ''' Views and tokens shown as cut; both are cleared and refilled on every redraw from the
    ''' clipboard state.
    ''' </summary>
    Private mCutViews As New QDcView(QDgGlobal.DisplayClassAndMethod + "- CutViews")
    Private mCutTokens As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod + "- CutTokens")
    ''' <summary>
    ''' Text written around cut ranges. Its length is added to text positions wherever a cut token's
    ''' StartPos is converted to columns.
    ''' </summary>
    Private mCutSymbol As String = ""
#End Region

    ''' <summary>
    ''' Font applied by SetFormat.
    ''' </summary>
    Private mFont As New System.Drawing.Font("Arial", 20)

#End Region

End Class

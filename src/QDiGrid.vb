''' <summary>
''' Grid view over a QDbViewCellRoot. Row 1 and column 1 hold headers and the other cells hold view
''' cells. FromTag maps a cell's Tag back to its view cell. Editing starts only on a second left
''' click on the same text cell, and cut, copy and paste are always refused.
''' </summary>
Friend Class QDiGrid
    Inherits Syncfusion.Windows.Forms.Grid.GridControl
    Implements IQDControl
    Implements IQDViewControl

#Region "private def"
    Private mRoot As QDbViewCellRoot = QDbViewCellRoot.Empty
    Private mCounter As Integer
    ''' <summary>
    ''' -1 means no earlier click. Mouse-up compares against these values to detect a second click
    ''' on the same cell.
    ''' </summary>
    Private mLastClickedRow As Integer = -1
    Private mLastClickedCol As Integer = -1
    Private mEditAllowed As Boolean
    ''' <summary>
    ''' Set when the current cell is activated. UpdateSelection consumes it once, and a selection
    ''' change not caused by mouse-move clears it.
    ''' </summary>
    Private mCellActivated As Boolean
    Private mShowSelectionInView As Boolean = False
    Private mLastKeyPressed As Keys
#End Region

#Region "new/init/instance"
    Private Sub OnNew()
        Dim cellStyleStandard As Syncfusion.Windows.Forms.Grid.GridStyleInfo

        cellStyleStandard = Me.CellStyleStandard()

        ' *** 2Header *** I added the CellStyleHeaderXXX() functions, so intellisense
        '           also knows the code. So these members are "used" even if not referenced in code

        ' *** 2Header ***
        CellStyleHeader()

        CellStyleHeaderRow()

        ' *** 2Header ***
        CellStyleHeaderColumn()
        AddHandler QDbViewManager.UpdateHideSelection, AddressOf UpdateHideSelectionHandler

        ' These are shared members, so they apply to every grid in the process. Style copies keep
        ' the same Tag object, and disposing a style does not dispose its Tag.
        Syncfusion.Windows.Forms.Grid.GridStyleInfoStore.TagProperty.IsCloneable = False
        Syncfusion.Windows.Forms.Grid.GridStyleInfoStore.TagProperty.IsDisposable = False

        ' Set some office syle properties
        With cellStyleStandard
            .AllowEnter = True
            .CellType = "TextBox"
            .HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Left
            .VerticalAlignment = Syncfusion.Windows.Forms.Grid.GridVerticalAlignment.Middle
            .WrapText = False
            .Trimming = System.Drawing.StringTrimming.EllipsisCharacter
        End With

        ' freeze the first row and first column
        Me.Rows.FrozenCount = 1
        Me.Cols.FrozenCount = 1
    End Sub

    Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
    End Sub

    Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
        iPopupMenuManager.SetXPContextMenu(Me, iPopupMenu)
    End Sub

    ' *** initialize image lists ***
    '<summary>
    ' (all) initialize image lists
    '</summary>
    Protected Overridable Sub InitImageLists() Implements IQDControl.InitImageLists

        Dim imageList As System.Windows.Forms.ImageList
        imageList = QDgGlobal.ImageList

        ' Standard is the base style of body cells, so every cell that does not override the image
        ' list uses this one.
        CellStyleStandard().ImageList = imageList
    End Sub

    ' *** commands and context menus ***
    ' (Qi) initialize commands and context menus
    Public Sub InitCommands() Implements IQDControl.InitCommands
    End Sub

    Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            ' Technical name presentation is not supported here. The getter always returns Nil and
            ' assigned values are discarded.
            Return QDeTechnicalNamePresentation.Nil
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
        End Set
    End Property

#End Region

#Region "interface - IQDViewControl"

#Region "Public properties"
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
        End Set
    End Property
#End Region

#Region "events"

#Region "itemdoubleclick"
    Public Event ItemDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Implements IQDViewControl.ItemDoubleClick

    '<summary>
    ' (global) handle the doubleclick event of the tree control
    ' fire the ItemDoubleClick event
    '</summary>
    Protected Overridable Sub OnItemDoubleClick(ByVal iE As System.EventArgs)
        RaiseEvent ItemDoubleClick(Me, iE)
    End Sub
#End Region

#Region "item selection changed"
    Public Event ItemSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements IQDViewControl.ItemSelectionChanged

    '<summary>
    ' (global) the selction in the tree view has changed
    ' fire the ItemSelectionChanged event
    '</summary>
    Protected Overridable Sub OnItemSelectionChanged(ByVal iE As System.EventArgs)
        RaiseEvent ItemSelectionChanged(Me, iE)
    End Sub
#End Region

#Region "drag events"
    Public Event ItemDrag(ByVal sender As Object, ByVal e As QDaDragDropEventArgs) Implements IQDViewControl.ItemDrag

    ' (global) start drag to available structure elements
    Protected Overridable Sub OnItemDrag(ByVal iE As QDaDragDropEventArgs)
        RaiseEvent ItemDrag(Me, iE)
    End Sub

    Public Event ItemDragOver(ByVal sender As Object, ByVal e As QDaDragDropEventArgs) Implements IQDViewControl.ItemDragOver

    ' (global) start drag to available structure elements
    Protected Overridable Sub OnItemDragOver(ByVal iE As QDaDragDropEventArgs)
        RaiseEvent ItemDragOver(Me, iE)
    End Sub

    Public Event ItemDragDrop(ByVal sender As Object, ByVal e As QDaDragDropEventArgs) Implements IQDViewControl.ItemDragDrop

    ' (global) start drag to available structure elements
    Protected Overridable Sub OnItemDragDrop(ByVal iE As QDaDragDropEventArgs)
        RaiseEvent ItemDragDrop(Me, iE)
    End Sub
#End Region

#Region "editing events"
    ''' <summary>
    ''' Editing of an item in the view is started
    ''' </summary>
    ''' <remarks>
    ''' Editing can be cancelled by setting the event argument Cancel = True. In this case
    ''' editing will not start.
    ''' </remarks>
    Public Event ItemBeforeEdit(ByVal sender As Object, ByVal e As QDaItemEditEventArgs) Implements IQDViewControl.ItemBeforeEdit

    ' (qi) item is currently being edited by the user
    Protected Overridable Sub OnItemBeforeEdit(ByVal iE As QDaItemEditEventArgs)
        RaiseEvent ItemBeforeEdit(Me, iE)
    End Sub

    ''' <summary>
    ''' The text of an item in the view was changed due to user input
    ''' </summary>
    ''' <remarks>
    ''' The text of an item is only changed when the editing ends. A determined item text is
    ''' part of the event argument, the new item text can be accessed by NewText
    ''' </remarks>
    Public Event ItemTextChanged(ByVal sender As Object, ByVal e As QDaItemEditEventArgs) Implements IQDViewControl.ItemTextChanged

    ' (qi) the item text is changed
    Protected Overridable Sub OnItemTextChanged(ByVal iE As QDaItemEditEventArgs)
        RaiseEvent ItemTextChanged(Me, iE)
    End Sub

    ''' <summary>
    ''' The text of an item was changed, thechange can be verified
    ''' </summary>
    ''' <remarks>
    ''' The text of an item is only changed when the editing ends, before the LabelChangedEvent
    ''' is fired. The LabelChangedEvent can be canceled by setting e.CancelEdit. In this case editing
    ''' is restarted
    ''' </remarks>
    Public Event ItemTextValidate(ByVal sender As Object, ByVal e As QDaItemEditEventArgs) Implements IQDViewControl.ItemTextValidate

    ' (qi) check for maximum object length
    Protected Overridable Sub OnItemTextValidate(ByVal iE As QDaItemEditEventArgs)
        RaiseEvent ItemTextValidate(Me, iE)
    End Sub

    ''' <summary>
    ''' Editing of an item in the view has ended
    ''' </summary>
    Public Event ItemAfterEdit(ByVal sender As Object, ByVal e As QDaItemEditEventArgs) Implements IQDViewControl.ItemAfterEdit

    ' (qi) handle the current cell label has finished
    Protected Overridable Sub OnItemAfterEdit(ByVal iE As QDaItemEditEventArgs)
        RaiseEvent ItemAfterEdit(Me, iE)
    End Sub
#End Region

#End Region

#Region "private def"
    Private mItemEditEventArgs As New QDaItemEditEventArgs()
    Private mCellBounds As System.Drawing.Rectangle
#End Region

#End Region

#Region "cell styles"
    Private Function CellStyleStandard() As Syncfusion.Windows.Forms.Grid.GridStyleInfo
        ' Static is per instance here, so each grid looks up its style once and then reuses it.
        Static cellStyle As Syncfusion.Windows.Forms.Grid.GridStyleInfo = MyBase.BaseStylesMap("Standard").StyleInfo
        Return cellStyle
    End Function

    Private Function CellStyleHeader() As Syncfusion.Windows.Forms.Grid.GridStyleInfo
        Static cellStyle As Syncfusion.Windows.Forms.Grid.GridStyleInfo = MyBase.BaseStylesMap("Header").StyleInfo
        Return cellStyle
    End Function

    Private Function CellStyleHeaderRow() As Syncfusion.Windows.Forms.Grid.GridStyleInfo
        Static cellStyle As Syncfusion.Windows.Forms.Grid.GridStyleInfo = MyBase.BaseStylesMap("Row Header").StyleInfo
        Return cellStyle
    End Function

    Private Function CellStyleHeaderColumn() As Syncfusion.Windows.Forms.Grid.GridStyleInfo
        Static cellStyle As Syncfusion.Windows.Forms.Grid.GridStyleInfo = MyBase.BaseStylesMap("Column Header").StyleInfo
        Return cellStyle
    End Function
#End Region

#Region "constructor"
    Public Sub New()
        MyBase.New()
        OnNew()
    End Sub
#End Region

#Region "properties and methods"
    Public Property Root() As QDbViewCellRoot
        Get
            Return mRoot
        End Get
        Set(ByVal Value As QDbViewCellRoot)
            ' Assigning the same root does nothing. Assigning Nothing stores it without a refresh,
            ' so the old cells stay on screen.
            If Not Value Is mRoot Then
                mRoot = Value
                If Not mRoot Is Nothing Then
                    mRoot.SetGrid(Me)
                    RefreshGrid()
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Description("For all grids having this property set, the selection is shown in the last one grid which had the focus"), _
     System.ComponentModel.DefaultValue(False), _
     System.ComponentModel.Category("Behaviour")> _
    Public Property ShowSelectionInView() As Boolean
        Get
            Return mShowSelectionInView
        End Get
        Set(ByVal Value As Boolean)
            mShowSelectionInView = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds every cell from mRoot, which must not be Nothing. It sizes the grid to RowGrid by
    ''' ColumnGrid, restyles header and body cells, hides rows and columns whose header is an
    ''' inverse formula, and selects cells flagged FocusOnNextRefresh.
    ''' </summary>
    Public Sub RefreshGrid()
        Dim viewCell As QDbViewCell
        Dim styleInfo As Syncfusion.Windows.Forms.Grid.GridStyleInfo = Nothing
        Dim row As Integer
        Dim col As Integer
        Dim areaType As QDeAreaType = DisplayContext.AreaType
        Dim focusRanges As New Syncfusion.Windows.Forms.Grid.GridRangeInfoList()
        Dim range As Syncfusion.Windows.Forms.Grid.GridRangeInfo = Nothing

        ' True also clears the cell styles, so BaseStyle values from the previous root do not
        ' carry over.
        ClearCells(GridCellsRange, True)
        ColCount = mRoot.ColumnGrid
        RowCount = mRoot.RowGrid
        If Not mRoot.Cells Is Nothing Then
            For Each viewCell In mRoot.Cells
                row = viewCell.RowGrid
                col = viewCell.ColumnGrid
                styleInfo = Me(row, col)
                ' Corner cell (1,1) is styled only when its model object is a QDbArea, otherwise
                ' it stays blank.
                If row <> 1 OrElse col <> 1 OrElse TypeOf viewCell.ModelObject Is QDbArea Then
                    If row = 1 AndAlso col = 1 Then
                        ' In CellExternal areas the corner takes the column-header style, and the
                        ' rest of row 1 and the body get no base style here.
                        styleInfo.BaseStyle = IIf(areaType = QDeAreaType.CellExternal, "Column Header", "Header").ToString()
                    ElseIf col = 1 AndAlso row > 1 Then
                        Try
                            styleInfo.BaseStyle = "Row Header"
                            ' Reset to visible on every refresh, so a row whose header is no
                            ' longer an inverse formula appears again.
                            Rows.Hidden(row) = False
                            If TypeOf viewCell.ModelObject Is QDbFormula AndAlso CType(viewCell.ModelObject, QDbFormula).IsInverse Then
                                Rows.Hidden(row) = True
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf row = 1 AndAlso col > 1 AndAlso areaType <> QDeAreaType.CellExternal Then
                        Try
                            styleInfo.BaseStyle = "Column Header"
                            Cols.Hidden(col) = False
                            If TypeOf viewCell.ModelObject Is QDbFormula AndAlso CType(viewCell.ModelObject, QDbFormula).IsInverse Then
                                Cols.Hidden(col) = True
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf areaType <> QDeAreaType.CellExternal Then
                        styleInfo.BaseStyle = "Standard"
                    End If
                    viewCell.UpdateCell(styleInfo)
                    ' The flag is consumed here, so each request moves the focus only once.
                    If viewCell.FocusOnNextRefresh Then
                        viewCell.FocusOnNextRefresh = False
                        focusRanges.Add(Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cell(row, col))
                    End If
                End If
            Next
            If focusRanges.Count > 0 Then
                ' The selection is replaced inside the dispatcher's forced-dispatch bracket, and
                ' Begin and End must stay paired.
                QDdEventDispatcher.EnableDispatchForceBegin()
                Selections.Clear()
                For Each range In focusRanges
                    Selections.Add(range)
                Next
                QDdEventDispatcher.EnableDispatchForceEnd()
            End If
        End If
        RowHeights.ResizeToFit(GridCellsRange)
    End Sub

    Private Function IsFocused() As Boolean Implements IQDViewControl.Focused
        Return MyBase.Focused
    End Function

    Public Property SelectedViews() As System.Collections.ArrayList Implements IQDViewControl.SelectedViews
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
        End Set
    End Property

    Private ReadOnly Property ViewRoot() As IQDView Implements IQDViewControl.Root
        Get
            Return Root
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property DisplayContext() As QDbDisplayContext Implements IQDViewControl.DisplayContext
        Get
            Dim context As QDbDisplayContext
            If Root Is Nothing Then
                context = QDbDisplayContext.Empty
            Else
                context = Root.DisplayContext
            End If
            Return context
        End Get
    End Property

    ''' <summary>
    ''' Tag may hold the QDbViewCell itself or a string key into QDbViewManager.ViewPool. Nothing
    ''' yields Nothing. Any other type is reported through Debug.Fail and also yields Nothing, so
    ''' callers must allow for Nothing.
    ''' </summary>
    Private Function FromTag(ByVal iItem As Syncfusion.Windows.Forms.Grid.GridStyleInfo) As QDbViewCell
        Dim viewCell As QDbViewCell
        Dim tag As Object = iItem.Tag
        If TypeOf tag Is QDbViewCell Then
            viewCell = CType(tag, QDbViewCell)
        ElseIf TypeOf tag Is String Then
            viewCell = CType(QDbViewManager.ViewPool()(CStr(tag)), QDbViewCell)
        ElseIf tag Is Nothing Then
            viewCell = Nothing
        Else
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "- wrong object in Tag", "")
            viewCell = Nothing
        End If
        Return viewCell
    End Function

    ''' <summary>
    ''' Returns one shared QDcView kept in a Static local and cleared on every call, so a result a
    ''' caller kept from an earlier call changes too. Only cells whose Tag is a QDbViewCell are
    ''' collected. The loop stops past RowCount or ColCount, so whole-row or whole-column ranges do
    ''' not run beyond the grid.
    ''' </summary>
    Public Function SelectedViewNodes(ByVal iIsDragDrop As Boolean) As QDcView Implements IQDViewControl.SelectedViewNodes
        Static viewNodes As QDcView
        Dim rangeList As Syncfusion.Windows.Forms.Grid.GridRangeInfoList = Nothing
        Dim range As Syncfusion.Windows.Forms.Grid.GridRangeInfo = Nothing

        If viewNodes Is Nothing Then
            viewNodes = New QDcView("QDiGrid-SelectedViewNodes")
        End If
        viewNodes.Clear()
        Selections.GetSelectedRanges(rangeList, True)
        Dim row As Integer
        Dim col As Integer
        Dim styleInfo As Syncfusion.Windows.Forms.Grid.GridStyleInfo
        Dim cellCount As Integer
        For Each range In rangeList
            If range.GetFirstCell(row, col) Then
                Do
                    cellCount += 1
                    styleInfo = Me(row, col)
                    If TypeOf styleInfo.Tag Is QDbViewCell Then
                        viewNodes.Add(FromTag(styleInfo), False)
                    End If
                Loop While range.GetNextCell(row, col) AndAlso (row <= RowCount AndAlso col <= ColCount)
            End If
        Next
        ' When nothing was collected and exactly one cell was visited, the root stands in for that
        ' cell.
        If viewNodes.Count = 0 AndAlso Not Root Is Nothing AndAlso cellCount = 1 Then
            viewNodes.Add(Root, False)
            ' range still holds the last range from the loop. Example: for cell (3,4) in a
            ' CellNormal area, RowSource comes from (3,1) and ColumnSource from (1,4).
            range.GetFirstCell(row, col)
            If Root.DisplayContext.AreaType = QDeAreaType.CellNormal Then
                Root.RowSource = CType(FromTag(Me(row, 1)).ModelObject, IQDStructureMember)
                Root.ColumnSource = CType(FromTag(Me(1, col)).ModelObject, IQDStructureMember)
            End If
        End If
        Return viewNodes
    End Function

    Public Function EnsureVisible(ByVal iViews As QDcView) As Boolean Implements IQDViewControl.EnsureVisible
        Dim isVisible As Boolean
        Dim viewCell As QDbViewCell
        If TypeOf iViews(0) Is QDbViewCell Then
            Selections.Clear(False)
            For Each viewCell In iViews
                Selections.Add(Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cell(viewCell.RowGrid, viewCell.ColumnGrid))
            Next
            [Select]()
            viewCell = CType(iViews(0), QDbViewCell)
            ScrollCellInView(Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cell(viewCell.RowGrid, viewCell.ColumnGrid))
            Me.CurrentCell.MoveTo(viewCell.RowGrid, viewCell.ColumnGrid, Syncfusion.Windows.Forms.Grid.GridSetCurrentCellOptions.BeginEndUpdate, False)
            isVisible = True
        End If
        Return isVisible
    End Function
#End Region

#Region "protected event handlers"
    Protected Overrides Sub OnCellDoubleClick(ByVal e As Syncfusion.Windows.Forms.Grid.GridCellClickEventArgs)
        MyBase.OnCellDoubleClick(e)  ' sets the new selection
        OnItemDoubleClick(EventArgs.Empty)
    End Sub

    ' start editing
    Protected Overrides Sub OnCurrentCellStartEditing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Editing is cancelled by default. It starts only when mouse-up set mEditAllowed and no
        ' ItemBeforeEdit handler set Cancel. The shared event argument object is reinitialised
        ' before each raise.
        Dim cancelEdit As Boolean

        MyBase.OnCurrentCellStartEditing(e)
        cancelEdit = True
        If mEditAllowed Then
            Dim viewCell As QDbViewCell
            viewCell = FromTag(CurrentCellInfo.CellView.StyleInfo)
            mItemEditEventArgs.Init(True, viewCell)
            OnItemBeforeEdit(mItemEditEventArgs)
            cancelEdit = mItemEditEventArgs.Cancel
        End If
        e.Cancel = cancelEdit

    End Sub

    Protected Overrides Sub OnDrawCurrentCellBorder(ByVal e As Syncfusion.Windows.Forms.Grid.GridDrawCurrentCellBorderEventArgs)
        MyBase.OnDrawCurrentCellBorder(e)
        If Not mEditAllowed Then
            Dim Brush As System.Drawing.SolidBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(64, System.Drawing.Color.Blue))
            e.Graphics.FillRectangle(Brush, e.Bounds)
            Brush.Dispose()
            e.Cancel = True
        End If
    End Sub

    Protected Overrides Sub OnGridControlMouseDown(ByVal e As Syncfusion.Windows.Forms.CancelMouseEventArgs)
        MyBase.OnGridControlMouseDown(e)
        If e.MouseEventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim col As Integer
            Dim row As Integer
            PointToRowCol(New Point(e.MouseEventArgs.X, e.MouseEventArgs.Y), row, col)
            Dim styleInfo As Syncfusion.Windows.Forms.Grid.GridStyleInfo = Me(row, col)
            ' Row and column 0 count as inside. Points outside the grid fall back to corner cell
            ' (1,1).
            If Not (row >= 0 AndAlso col >= 0 AndAlso row <= RowCount AndAlso col <= ColCount) Then
                ' reselect the root element
                row = 1
                col = 1
            End If
            Me.CurrentCell.MoveTo(row, col, Syncfusion.Windows.Forms.Grid.GridSetCurrentCellOptions.BeginEndUpdate, False)
            ' A click outside the current selection replaces it with that single cell. Inside it,
            ' the selection is kept and ItemSelectionChanged is raised again.
            If Selections.Ranges.AnyRangeIntersects(CurrentCell.RangeInfo) = False Then
                Selections.Clear()
                Selections.Add(Syncfusion.Windows.Forms.Grid.GridRangeInfo.Cell(row, col))
            Else
                ' reset the selection back to the selections made for the QDControl
                OnItemSelectionChanged(EventArgs.Empty)
            End If
        End If
    End Sub

    ' for cases when we get the cell click and mouse down events
    Protected Overrides Sub OnGridControlMouseUp(ByVal e As Syncfusion.Windows.Forms.CancelMouseEventArgs)
        MyBase.OnGridControlMouseUp(e)
        Dim col As Integer
        Dim row As Integer
        PointToRowCol(New Point(e.MouseEventArgs.X, e.MouseEventArgs.Y), row, col)
        Dim styleInfo As Syncfusion.Windows.Forms.Grid.GridStyleInfo = Me(row, col)
        ' Editing is allowed only on a second left-button mouse-up on the same cell, in a writable
        ' grid, on a non-empty TextBox cell. Example: clicks on (2,3) then (2,3) allow it, but
        ' (2,3) then (2,4) do not. Any other mouse-up resets the flag, and the position is stored
        ' either way.
        mEditAllowed = row >= 0 AndAlso col >= 0 AndAlso _
                        e.MouseEventArgs.Button = System.Windows.Forms.MouseButtons.Left AndAlso _
                        row = mLastClickedRow AndAlso col = mLastClickedCol AndAlso _
                        Not Me.ReadOnly AndAlso _
                        styleInfo.Text <> "" AndAlso _
                        styleInfo.CellType = "TextBox"
        mLastClickedCol = col
        mLastClickedRow = row
    End Sub

    ' we have renamed a cell
    Protected Overrides Sub OnCurrentCellEditingComplete(ByVal e As System.EventArgs)
        ' Updating the cell style here leads to a recursion. The Handler of this event accesses
        ' the view which activates the grid. In the notification of activated, we're updating all cell
        ' styles. This sets the grid style info with the scrollbar calculation which makes the grid scroll
        ' and the original requested cell goes out of sight again.
        Dim viewCell As QDbViewCell

        viewCell = FromTag(CurrentCellInfo.CellView.StyleInfo)
        ' Cleared so that another edit needs a new second click. The edited cell's Tag must
        ' resolve to a view cell, because its text is copied there after the base call.
        mEditAllowed = False
        MyBase.OnCurrentCellEditingComplete(e)
        viewCell.Text = CurrentCellInfo.CellView.StyleInfo.Text
        mItemEditEventArgs.Init(viewCell)
        OnItemAfterEdit(mItemEditEventArgs)
    End Sub

    ' gets called before On_CellClick which handles the selection
    Protected Overrides Sub OnCurrentCellControlLostFocus(ByVal e As System.Windows.Forms.ControlEventArgs)
        ' Losing the editor's focus ends the edit permission.
        mEditAllowed = False
    End Sub

    Protected Overrides Sub OnCurrentCellControlKeyMessage(ByVal e As Syncfusion.Windows.Forms.Grid.GridCurrentCellControlKeyMessageEventArgs)
        Dim row As Integer
        ' Read before the base call because the key may move the current cell. Only the row being
        ' typed in is refitted.
        row = CurrentCell.RowIndex

        MyBase.OnCurrentCellControlKeyMessage(e)

        ' IF THE LINE GIVES A BLUE SCREEN, THIS IS BECAUSE THE RIGHT HOTFIX FROM SYNCFUSION WAS NOT INCLUDED IN 8000.
        RowHeights.ResizeToFit(Syncfusion.Windows.Forms.Grid.GridRangeInfo.Row(row))
    End Sub

    ' we can edit already 
    Protected Overrides Sub OnCurrentCellActivated(ByVal e As EventArgs)
        MyBase.OnCurrentCellActivated(e)
        mCellActivated = True
    End Sub

    Protected Overrides Sub OnSelectionChanged(ByVal e As Syncfusion.Windows.Forms.Grid.GridSelectionChangedEventArgs)
        Dim selRange As Syncfusion.Windows.Forms.Grid.GridRangeInfo
        selRange = e.Range
        MyBase.OnSelectionChanged(e)
        ' Changes during mouse-move are ignored. Any other change clears mCellActivated and raises
        ' ItemSelectionChanged when something is selected.
        If e.Reason <> Syncfusion.Windows.Forms.Grid.GridSelectionReason.MouseMove Then
            mCellActivated = False
            If selRange.Top = 0 AndAlso selRange.Left = 0 AndAlso selRange.Width = 1 AndAlso selRange.Height = 1 Then
                selRange = CurrentCell.RangeInfo
            End If
            If Me.Selections.Count > 0 Then
                OnItemSelectionChanged(EventArgs.Empty)
            End If
        End If
    End Sub

    ' gets called before OnCurrentCellActivated
    ' so for a mouse down we get CellClick, MouseDown, Select, CellActivated, SelectionChanged (and mouseup - only if you release the mouse on another cell)
    ' for the key operations we get only few events (KeyDown, LeaveCell, Select, ActivateCurrentCell (at the end of the action only for tab))
    Protected Overrides Sub OnCellClick(ByVal e As Syncfusion.Windows.Forms.Grid.GridCellClickEventArgs)
        Dim viewCell As QDbViewCell = Nothing
        Dim viewCell2Select As QDbViewCell = Nothing
        Dim styleInfo As Syncfusion.Windows.Forms.Grid.GridStyleInfo = Nothing

        ' Only exactly Ctrl or exactly Shift is checked. Ctrl and Shift pressed together match
        ' neither value.
        If Control.ModifierKeys = Keys.Control OrElse Control.ModifierKeys = Keys.Shift Then
            ' The shift or control key is pressed
            ' Is this valid 
            If Selections.Count > 0 Then
                viewCell = CType(SelectedViewNodes(False)(0), QDbViewCell)
                styleInfo = Me.Item(e.RowIndex, e.ColIndex)
                If TypeOf (styleInfo.Tag) Is QDbViewCell Then
                    viewCell2Select = CType(styleInfo.Tag, QDbViewCell)
                End If
                If Not viewCell2Select Is Nothing Then
                    ' Cancels the click when the first selected cell's model object does not allow
                    ' multi-selection with the clicked one. Cells without a view cell are not
                    ' checked here.
                    e.Cancel = (Not viewCell.ModelObject.IsMultiSelectAllowed(viewCell2Select.ModelObject, QDeAreaType.Nil))
                End If
            End If

        End If

        MyBase.OnCellClick(e)
        UpdateSelection()

    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyUp(e)
        UpdateSelection()
    End Sub

    ''' <summary>
    ''' Runs once per activation. A selection whose first range misses the current cell is dropped,
    ''' and an empty selection becomes the current cell.
    ''' </summary>
    Private Sub UpdateSelection()
        If mCellActivated Then
            mCellActivated = False
            If Me.Selections.Count > 0 AndAlso Not Selections.Ranges(0).IntersectsWith(CurrentCell.RangeInfo) Then
                Me.Selections.Clear(False)
            End If
            If Me.Selections.Count = 0 Then
                Me.Selections.Add(CurrentCell.RangeInfo)
            End If
        End If
    End Sub

    ' we will get, if implemented, both, ClipboardCanXxx and ClipboardXxx; in both cases we do not want any action in
    ' the grid
    Private Sub ClipboardCanCutCopyPasteHandler(ByVal sender As Object, _
                                                ByVal e As Syncfusion.Windows.Forms.Grid.GridCutPasteEventArgs) _
                                                Handles MyBase.ClipboardCanCopy, MyBase.ClipboardCanCut, MyBase.ClipboardCanPaste
        ' Handled with Result False refuses the operation. The same handler serves cut, copy and
        ' paste.
        e.Handled = True
        e.Result = False
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        ' Lets the view manager show the shared selection in this grid, which now has the focus.
        ' ItemSelectionChanged is then raised so listeners read this grid's selection.
        If ShowSelectionInView Then
            QDbViewManager.OnUpdateHideSelection()
        End If
        OnItemSelectionChanged(e)
    End Sub

    Private Sub UpdateHideSelectionHandler()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RemoveHandler QDbViewManager.UpdateHideSelection, AddressOf UpdateHideSelectionHandler
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' draws the message
    Protected Overrides Sub OnDrawCellDisplayText(ByVal e As Syncfusion.Windows.Forms.Grid.GridDrawCellDisplayTextEventArgs)
        MyBase.OnDrawCellDisplayText(e)
        Dim viewCell As QDbViewCell
        Dim messageType As QDeMessageType
        ' mCellBounds is set by OnDrawCell for the cell being drawn. The line uses the full cell
        ' height and the text rectangle's left edge, with its width capped at the cell width.
        Dim centerBounds As System.Drawing.Rectangle = New System.Drawing.Rectangle(e.TextRectangle.Left, mCellBounds.Y, System.Math.Min(e.TextRectangle.Width, mCellBounds.Width), mCellBounds.Height)
        ' e.TextRectangle is set to somtehing which is not consistent with the cell rectangle, so we
        ' set it to a correct value
        viewCell = FromTag(e.Style)
        ' No message counts as Success. Only types whose numeric value is above 0 get a message
        ' line.
        If viewCell Is Nothing OrElse viewCell.Message Is Nothing Then
            messageType = QDeMessageType.Success
        Else
            messageType = viewCell.Message.MessageType
        End If

        If CInt(messageType) > 0 Then
            QDgGraphics.DrawMessageLine(e.Graphics, messageType, centerBounds, e.DisplayText, e.Style.Font.GdipFont, e.Style.VerticalAlignment)
        End If
    End Sub

    Protected Overrides Sub OnDrawCell(ByVal e As Syncfusion.Windows.Forms.Grid.GridDrawCellEventArgs)
        ' Must stay before the base call, because the display-text override reads mCellBounds
        ' while the cell is drawn.
        mCellBounds = e.Bounds
        MyBase.OnDrawCell(e)
    End Sub

    Protected Overrides Sub OnSelectionChanging(ByVal e As Syncfusion.Windows.Forms.Grid.GridSelectionChangingEventArgs)
        Dim row As Integer
        Dim col As Integer
        Dim styleInfo As Syncfusion.Windows.Forms.Grid.GridStyleInfo = Nothing
        Dim viewCell2Select As QDbViewCell = Nothing
        Dim viewCell As QDbViewCell = Nothing
        ' Same multi-select check as OnCellClick, also covering keyboard selection. Ctrl and Shift
        ' together are not checked.
        If Control.ModifierKeys = Keys.Control OrElse Control.ModifierKeys = Keys.Shift Then
            ' The shift or control key is pressed
            ' Is this valid 
            If Selections.Count > 0 Then
                viewCell = CType(SelectedViewNodes(False)(0), QDbViewCell)
                If e.Range.GetFirstCell(row, col) Then
                    ' On mouse down, the range can report the first selected cell itself. In that
                    ' case the neighbour in the direction of the last arrow key is checked
                    ' instead. Example: first cell (3,3) and last key Right give (3,4). Any other
                    ' key leaves styleInfo Nothing, which cancels.
                    If e.Reason = Syncfusion.Windows.Forms.Grid.GridSelectionReason.MouseDown AndAlso row = viewCell.RowGrid AndAlso col = viewCell.ColumnGrid Then
                        ' There is a bug in the control when the control+shift keys is pressed
                        ' The selection range returns the WRONG cell when clicking 
                        ' In this case we take the last key press as THE LATEST PERFORMED activity
                        Select Case mLastKeyPressed
                            Case Keys.Left
                                If col > 0 Then styleInfo = Me.Item(row, col - 1)
                            Case Keys.Right
                                If col > 0 Then styleInfo = Me.Item(row, col + 1)
                            Case Keys.Up
                                If row > 0 Then styleInfo = Me.Item(row - 1, col)
                            Case Keys.Down
                                If row > 0 Then styleInfo = Me.Item(row + 1, col)
                        End Select
                    Else
                        styleInfo = Me.Item(row, col)
                    End If

                    If Not styleInfo Is Nothing AndAlso TypeOf styleInfo.Tag Is QDbViewCell Then
                        viewCell2Select = CType(styleInfo.Tag, QDbViewCell)
                        If Not viewCell2Select Is Nothing Then
                            e.Cancel = (Not viewCell.ModelObject.IsMultiSelectAllowed(viewCell2Select.ModelObject, QDeAreaType.Nil))
                        End If
                    Else
                        ' The empty area is pressed in the grid
                        e.Cancel = True
                    End If
                End If
            End If

        End If
        MyBase.OnSelectionChanging(e)

    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Recorded before the base call so that a selection change caused by this key sees it.
        mLastKeyPressed = e.KeyCode
        MyBase.OnKeyDown(e)
    End Sub

#End Region

End Class

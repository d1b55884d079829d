' Hosts three drop panes (oAggregated, oColumns, oRows) beside a read-only grid that previews the
' header layout the row and column panes would produce. Each update to the row or column pane
' restarts a 500 ms timer. Only when that timer elapses is DrawPreviewGrid marshalled onto the UI
' thread, so a burst of changes causes one redraw. DrawPreviewGrid uses PreviewCombCount to size
' each axis and PreviewGetCaptions to fill the header bands with repeating labels. A second timer,
' armed by the first layout after load, centers the splitters once. Splitter1 and Splitter2 are
' kept at the same position during and after a drag.
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports System.Design
Imports System.ComponentModel.Design


Friend Class QDuView
    Inherits System.Windows.Forms.UserControl
    Implements IQDControl, IQDEventDispatcher

    ''' <summary>
    ''' Set in OnLoad; OnLayout ignores layouts before this so splitter centering waits until the
    ''' control is actually shown.
    ''' </summary>
    Private mLoaded As Boolean
    ''' <summary>
    ''' Set by ResizeSplitters before it resizes the form, so the layouts that resize triggers do
    ''' not re-arm mSplitterTimer; centering therefore happens once per control.
    ''' </summary>
    Private mSplittersInitialized As Boolean
    ''' <summary>
    ''' Set to 0.5 whenever ResizeSplitters centers the splitters.
    ''' </summary>
    Private mSplitterXRelativePosition As Single
    Private mSplitterYRelativePosition As Single

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so its handlers must marshal any
    ''' control access back to the UI thread. The 2000 ms interval is overwritten with 500 before
    ''' OnLayout enables the timer.
    ''' </summary>
    Private WithEvents mSplitterTimer As New Timers.Timer(2000)
    ''' <summary>
    ''' Debounce timer for the preview; DrawPreviewGridDelayed restarts it on every call, so it
    ''' fires only 500 ms after the last update.
    ''' </summary>
    Private WithEvents mPreviewTimer As New Timers.Timer(500)

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Component Designer generated code "

#End Region

    ''' <summary>
    ''' The three drop panes share the same empty-area prompt; each text is looked up through
    ''' QDgGlobal.TextPool with the literal shown as the second argument.
    ''' </summary>
    Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
        Me.oAggregated.HeaderText = QDgGlobal.TextPool("055", "Aggregated")
        Me.oAggregated.BackgroundText = QDgGlobal.TextPool("239", "Drop items here")
        Me.oAggregated.DisplayBackgroundText = True
        Me.oColumns.HeaderText = QDgGlobal.TextPool("056", "Columns")
        Me.oColumns.BackgroundText = QDgGlobal.TextPool("239", "Drop items here")
        Me.oColumns.DisplayBackgroundText = True
        Me.oRows.HeaderText = QDgGlobal.TextPool("057", "Rows")
        Me.oRows.BackgroundText = QDgGlobal.TextPool("239", "Drop items here")
        Me.oRows.DisplayBackgroundText = True
        LabelText.Text = QDgGlobal.TextPool("058", "Preview")

        LabelImage.ImageList = QDgGlobal.ImageList
        LabelImage.ImageIndex = QDgConstants.IconId.PreviewLocal
    End Sub

    ''' <summary>
    ''' The three panes share the caller's popup menu, while LabelText gets its own new, empty
    ''' PopupMenu instead of the shared one.
    ''' </summary>
    Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As PopupMenusManager, ByVal iPopupMenu As PopupMenu) Implements IQDControl.InitContextMenu
        Me.oAggregated.InitContextMenu(iPopupMenuManager, iPopupMenu)
        Me.oColumns.InitContextMenu(iPopupMenuManager, iPopupMenu)
        Me.oRows.InitContextMenu(iPopupMenuManager, iPopupMenu)
        iPopupMenuManager.SetXPContextMenu(LabelText, New PopupMenu)
    End Sub

    ''' <summary>
    ''' Overridable hook; the interface member below forwards here, so a subclass override is what
    ''' IQDControl callers reach.
    ''' </summary>
    Protected Overridable Sub InitImageLists()
        Dim iImgLst As ImageList = QDgGlobal.ImageList

    End Sub
    Private Sub IQDControl_InitImageLists() Implements IQDControl.InitImageLists
        Me.InitImageLists()
    End Sub

    Public Sub InitCommands() Implements IQDControl.InitCommands

    End Sub

    ''' <summary>
    ''' The getter reads oAggregated only; this is consistent because the setter always writes the
    ''' same value to all three panes.
    ''' </summary>
    Public Overridable Property TechnicalNamePresentation As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return Me.oAggregated.TechnicalNamePresentation
        End Get
        Set(ByVal iPresentation As QDeTechnicalNamePresentation)
            Me.oAggregated.TechnicalNamePresentation = iPresentation
            Me.oColumns.TechnicalNamePresentation = iPresentation
            Me.oRows.TechnicalNamePresentation = iPresentation
        End Set
    End Property

#Region " Event Handlers "

    ''' <summary>
    ''' Propagates the cursor to each drop pane so the whole view shows it, for example during a
    ''' drag.
    ''' </summary>
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
            Me.oAggregated.Cursor = Value
            Me.oColumns.Cursor = Value
            Me.oRows.Cursor = Value
        End Set
    End Property


    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        mLoaded = True
    End Sub

    ''' <summary>
    ''' Arms the one-shot splitter timer on every layout between load and the first centering.
    ''' Repeated layouts only re-enable the same timer, so ResizeSplitters still runs once.
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(e)
        If mLoaded = True AndAlso mSplittersInitialized = False Then
            mSplitterTimer.Interval = 500
            mSplitterTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Disables itself first, making the timer one-shot. It then queues ResizeSplitters with
    ''' BeginInvoke on the parent form, because this runs off the UI thread.
    ''' </summary>
    Private Sub TimerElapsedHandler(ByVal sender As System.Object, _
    ByVal e As System.Timers.ElapsedEventArgs) Handles mSplitterTimer.Elapsed

        mSplitterTimer.Enabled = False

        Dim d As New QDgGlobal.DelegateForMethodCall(AddressOf ResizeSplitters)
        Dim iForm As System.Windows.Forms.Form = Me.FindForm
        iForm.BeginInvoke(d)

    End Sub

    ''' <summary>
    ''' The control's size is only final once the form is shown, so this runs from the timer rather
    ''' than the constructor. The flag is set before the width nudge so the layouts that the nudge
    ''' raises do not re-arm the timer.
    ''' </summary>
    Private Sub ResizeSplitters()
        Dim lForm As System.Windows.Forms.Form = Me.FindForm

        mSplittersInitialized = True
        With lForm
            .Width -= 2
            ' damit beim Minimieren ein Paint erzeugt wird 
            .Refresh()
            .Width += 2
        End With

        ' Centers the vertical splitters using integer division, for example Width 600 and
        ' splitter width 4 give (600 - 4) \ 2 = 298. Splitter2 copies that value so both halves
        ' line up.
        Me.Splitter1.SplitPosition = (Me.Width - Me.Splitter1.Width) \ 2
        Me.Splitter2.SplitPosition = Me.Splitter1.SplitPosition()
        Me.Splitter3.SplitPosition = (Me.Height - Me.Splitter3.Height) \ 2

        Me.mSplitterXRelativePosition = 0.5
        Me.mSplitterYRelativePosition = 0.5
    End Sub

    ''' <summary>
    ''' While either vertical splitter is dragged, imgSplitbar is shown over the other splitter as a
    ''' ghost bar. Its height spans that splitter plus Splitter3, so the user sees both halves move
    ''' together. The two are only really aligned in SplitterMovedHandler.
    ''' </summary>
    Private Sub SplitterMovingHandler(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles Splitter1.SplitterMoving, Splitter2.SplitterMoving
        Dim lSplitter As System.Windows.Forms.Splitter = CType(sender, System.Windows.Forms.Splitter)
        Dim iOriginalPoint As Point

        Using lGraphics As Graphics = Me.CreateGraphics()
        Using lLabel As New Label()

        ' Swap to the splitter that is not being dragged; that one is the bar being mimicked.
        If lSplitter Is Splitter1 Then
            lSplitter = Splitter2
        Else
            lSplitter = Splitter1
        End If

        ' Position and size are computed only when the drag starts, that is while the bar is still
        ' hidden; later moves only shift it horizontally to e.SplitX.
        If Me.imgSplitbar.Visible = False Then
            iOriginalPoint = lSplitter.PointToScreen(lSplitter.Location)

            iOriginalPoint = Me.PointToClient(iOriginalPoint)

            Me.imgSplitbar.Height = lSplitter.Height + Me.Splitter3.Height
            Me.imgSplitbar.Top = iOriginalPoint.Y - Me.Splitter3.Height

            Me.imgSplitbar.Visible = True
        End If

        Me.imgSplitbar.Left = e.SplitX
        End Using
        End Using

    End Sub

    ''' <summary>
    ''' Re-entrancy guard: assigning SplitPosition below raises SplitterMoved again on the other
    ''' splitter. Without this flag the handlers would call each other.
    ''' </summary>
    Private gp As Boolean

    ''' <summary>
    ''' After a drag ends, hides the ghost bar and copies the moved splitter's position to both
    ''' vertical splitters. Each is assigned only if different, to avoid needless move events.
    ''' </summary>
    Private Sub SplitterMovedHandler(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles Splitter1.SplitterMoved, Splitter2.SplitterMoved
        Dim lSplitter As System.Windows.Forms.Splitter = CType(sender, System.Windows.Forms.Splitter)

        If gp = True Then Exit Sub
        gp = True
        Me.imgSplitbar.Visible = False

        If Me.Splitter1.SplitPosition <> lSplitter.SplitPosition Then
            Me.Splitter1.SplitPosition = lSplitter.SplitPosition
        End If
        If Me.Splitter2.SplitPosition <> lSplitter.SplitPosition Then
            Me.Splitter2.SplitPosition = lSplitter.SplitPosition
        End If

        gp = False

    End Sub

#End Region

#Region " Preview - Implementation "

    ''' <summary>
    ''' Stop and Start reset the countdown, so a burst of NodesUpdated events produces one redraw
    ''' 500 ms after the last one.
    ''' </summary>
    Private Sub DrawPreviewGridDelayed()
        mPreviewTimer.Stop()
        mPreviewTimer.Interval = 500
        mPreviewTimer.Start()
    End Sub

    '! Handles Timer Elapsed Event 
    ' runs DrawPreviewGrid() on the UI thread by calling Invoke 
    Private Sub PreviewTimerElapsedHandler(ByVal sender As System.Object, _
    ByVal e As System.Timers.ElapsedEventArgs) Handles mPreviewTimer.Elapsed
        ' Invoke is used only once the panel has a handle, since marshalling requires one. A
        ' handler firing before creation or after disposal simply skips the redraw.
        Dim d As New QDgGlobal.DelegateForMethodCall(AddressOf DrawPreviewGrid)

        mPreviewTimer.Stop()

        If Me.oPanelPreview.IsHandleCreated = True Then
            Me.oPanelPreview.Invoke(d)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the preview. Header rows are stacked at the top, one per non-empty column node,
    ''' above the data rows (row combinations). Header columns sit at the left, one per non-empty
    ''' row node, beside the data columns. Example: row nodes with 3 and 2 visible members give
    ''' lcRowSources 6 and lcColumnRows 2. One column node that is not a structure gives
    ''' lcColumnSources 2 and lcRowColumns 1. The grid is then min(6+1, 32) = 7 rows by min(2+2, 32)
    ''' = 4 columns.
    ''' </summary>
    Private Sub DrawPreviewGrid()
        Dim lRowNode As QDbViewNode, lColumnNode As QDbViewNode
        Dim llcRows As Integer, llcColumns As Integer
        Dim llNodes As New ArrayList
        Dim llRepetion As Integer
        Dim llStyle As GridStyleInfo = Nothing


        ' BeginInit/EndInit bracket all changes so the grid repaints once. The old contents are
        ' cleared first because the grid may shrink.
        Me.oPreview.BeginInit()

        Me.oPreview.ClearCells(GridRangeInfo.Cells(0, 0, Me.oPreview.RowCount, Me.oPreview.ColCount), True)

        Dim lcEmptyRowNodes As Integer = 0
        Dim lcEmptyColumnNodes As Integer = 0

        lRowNode = Me.oRows.Root
        lColumnNode = Me.oColumns.Root

        Dim lcRowNodes As Integer

        Dim lcColumnNodes As Integer

        If Not lRowNode Is Nothing Then
            ' Only the first 10 child nodes take part. PreviewCombCount applies the same limit, so
            ' the counts and the captions drawn below agree.
            lcRowNodes = Math.Min(lRowNode.Nodes.Count, 10)
            If lcRowNodes = 0 Then lRowNode = Nothing
        End If

        If Not lColumnNode Is Nothing Then
            lcColumnNodes = Math.Min(lColumnNode.Nodes.Count, 10)
            If lcColumnNodes = 0 Then lColumnNode = Nothing
        End If

        Dim lcRowSources As Integer = PreviewCombCount(lRowNode, lcEmptyRowNodes)
        Dim lcColumnSources As Integer = PreviewCombCount(lColumnNode, lcEmptyColumnNodes)

        ' The total is capped at 32 rows and 32 columns; the fill loops below stop at these
        ' bounds, so larger combinations are cut off.
        llcRows = Math.Min(lcRowSources + (lcColumnNodes - lcEmptyColumnNodes), 32)
        llcColumns = Math.Min(lcColumnSources + (lcRowNodes - lcEmptyRowNodes), 32)

        Dim lcRowColumns As Integer
        Dim lcColumnRows As Integer

        lcRowColumns = lcColumnNodes - lcEmptyColumnNodes
        lcColumnRows = lcRowNodes - lcEmptyRowNodes

        Me.oPreview.RowCount = llcRows
        Me.oPreview.Rows.FrozenCount = 0
        Me.oPreview.ColCount = llcColumns
        Me.oPreview.Cols.FrozenCount = 0

        llStyle = New Syncfusion.Windows.Forms.Grid.GridStyleInfo()

        Dim l2Border As New GridBorder(GridBorderStyle.Solid)
        Dim l3Border As New GridBorder(GridBorderStyle.Standard, Color.Beige)
        llStyle.CellAppearance = GridCellAppearance.Flat
        llStyle.BackColor = Color.LightSteelBlue
        llStyle.Borders.Top = l3Border
        llStyle.Borders.Bottom = l2Border
        llStyle.Borders.Left = l2Border
        llStyle.Borders.Right = l2Border

        ' Top header band (rows 0..lcRowColumns across every column) gets a beige top border, the
        ' left band gets a beige left border, and the corner where they overlap is then reset to
        ' plain.
        Me.oPreview.ChangeCells(GridRangeInfo.Cells(0, 0, lcRowColumns, llcColumns), llStyle)

        llStyle.Borders.Top = l2Border
        llStyle.Borders.Bottom = l2Border
        llStyle.Borders.Left = l3Border
        llStyle.Borders.Right = l2Border

        Me.oPreview.ChangeCells(GridRangeInfo.Cells(0, 0, llcRows, lcColumnRows), llStyle)

        ' the top left corner keeps the background of the control
        llStyle.ResetBaseStyle()
        llStyle.Borders.All = l2Border
        llStyle.BackColor = Me.BackColor
        Me.oPreview.ChangeCells(GridRangeInfo.Cells(0, 0, lcRowColumns, lcColumnRows), llStyle)

        Dim lRow As Integer
        Dim lColumn As Integer
        Dim lcDrawn As Integer
        Dim lcValues As Integer

        ' Row captions are written from the last row node to the first, moving one header column
        ' left each time. Each node's labels cycle through the data rows with a step equal to the
        ' product of the label counts already written. Example: inner labels x,y fill rows 2..7 as
        ' x,y,x,y,x,y; outer labels a,b,c then land on rows 2, 4 and 6.
        llRepetion = 1
        lColumn = lcColumnRows
        For lNode As Integer = lcRowNodes To 1 Step -1
            llNodes.Clear()
            ' Nodes without captions are skipped without using a header column, matching
            ' lcColumnRows, which excludes empty nodes.
            If PreviewGetCaptions(lRowNode.Nodes(lNode - 1), llNodes) Then

                lRow = lcRowColumns + 1
                lcDrawn = 0
                lcValues = llNodes.Count
                Do While lRow <= llcRows AndAlso lRow - lcRowColumns <= lcRowSources
                    ' Edits the style object the grid indexer returns for this cell; the beige top
                    ' border marks where each label's group begins.
                    llStyle = Me.oPreview(lRow, lColumn)
                    llStyle.Text = llNodes(lcDrawn Mod lcValues).ToString
                    llStyle.Borders.Top = l3Border
                    lcDrawn += 1
                    lRow += llRepetion
                Loop
                llRepetion *= lcValues
                lColumn -= 1
            End If
        Next

        llRepetion = 1
        lRow = lcRowColumns
        ' Same scheme along the other axis: column captions fill header rows from bottom to top,
        ' stepping across the data columns.
        For lNode As Integer = lcColumnNodes To 1 Step -1
            llNodes.Clear()
            If PreviewGetCaptions(lColumnNode.Nodes(lNode - 1), llNodes) Then

                lColumn = lcColumnRows + 1
                lcDrawn = 0
                lcValues = llNodes.Count
                Do While lColumn <= llcColumns AndAlso lColumn - lcColumnRows <= lcColumnSources
                    llStyle = Me.oPreview(lRow, lColumn)
                    llStyle.Text = llNodes(lcDrawn Mod lcValues).ToString
                    llStyle.Borders.Left = l3Border
                    lcDrawn += 1
                    lColumn += llRepetion
                Loop
                llRepetion *= lcValues
                lRow -= 1
            End If
        Next

        Me.oPreview.EndInit()

    End Sub

    ''' <summary>
    ''' Returns the number of label combinations along one axis, 1 for an absent root. Each
    ''' structure node among the first 10 multiplies the count by its number of visible members,
    ''' meaning members whose resolved Hidden value is empty. A structure with none is counted in
    ''' eEmptyData instead. Any other node doubles the count, matching the two placeholder captions
    ''' from PreviewGetCaptions; doubling stops once the count reaches 2050.
    ''' </summary>
    Private Function PreviewCombCount(ByVal iRootNode As QDbViewNode, ByRef eEmptyData As Integer) As Integer
        Dim llcData, llCount As Integer
        Dim lNode As QDbViewNode
        Dim lStructure As QDbStructure
        Dim lSE As QDbElement
        Dim lcSeen As Integer = 0

        PreviewCombCount = 1
        eEmptyData = 0

        If Not iRootNode Is Nothing Then

            For Each lNode In iRootNode.Nodes
                lcSeen += 1
                If lcSeen > 10 Then Exit For
                If TypeOf lNode.ModelObject Is QDbStructure Then
                    llcData = 0
                    lStructure = lNode.ModelObject
                    For Each lSE In lStructure.Using
                        Select Case True
                            Case TypeOf lSE Is IQDStructureMember
                                If lSE.Hidden.ValueResolved = "" Then
                                    llcData += 1
                                End If
                        End Select
                    Next lSE

                    If llcData = 0 Then
                        eEmptyData += 1
                    Else
                        PreviewCombCount *= llcData
                    End If
                Else
                    If PreviewCombCount < 2050 Then
                        PreviewCombCount *= 2
                    End If

                End If

            Next
        End If
    End Function

    ''' <summary>
    ''' Appends the labels one node contributes to eCaptions and reports whether there are any. An
    ''' absent node returns False. A structure adds the text of each visible member and returns True
    ''' only if it added at least one. Any other node adds two placeholder captions built from its
    ''' text and returns True.
    ''' </summary>
    Private Function PreviewGetCaptions(ByVal iNode As QDbViewNode, ByVal eCaptions As ArrayList) As Boolean
        Dim llcData As Integer
        Dim lcValues As Integer
        Dim lLabel As QDbElement
        Dim lStructure As QDbStructure

        Select Case True
            Case iNode Is Nothing
            Case TypeOf iNode.ModelObject Is QDbStructure
                llcData = 0
                lStructure = iNode.ModelObject
                For Each lLabel In lStructure.Using
                    Select Case True
                        Case TypeOf lLabel Is IQDStructureMember
                            If lLabel.Hidden.ValueResolved = "" Then
                                llcData += 1
                                eCaptions.Add(lLabel.Text.ValueResolvedPlain)
                            End If
                    End Select
                Next

                lcValues = llcData
                PreviewGetCaptions = lcValues > 0
            Case Else
                eCaptions.Add("a-" + iNode.Text)
                eCaptions.Add("b-" + iNode.Text)
                Return True
        End Select

    End Function

#End Region

#Region " Events "

    Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            EventDispatcher = Me.oEventDispatcher
        End Get
    End Property

#End Region

#Region " Events "
    ''' <summary>
    ''' Only row and column changes affect the preview; aggregated items are not drawn, so that pane
    ''' is not handled.
    ''' </summary>
    Private Sub NodesUpdatedHandler(ByVal iSender As Object, ByVal iE As System.EventArgs) _
    Handles oRows.NodesUpdated, oColumns.NodesUpdated

        Me.DrawPreviewGridDelayed()
    End Sub

    Private Sub oPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DrawPreviewGrid()
    End Sub

    ''' <summary>
    ''' This and the following handlers cancel clicks, cursor changes, hit tests, cell activation
    ''' and selection, so the preview cannot be interacted with.
    ''' </summary>
    Private Sub oPreview_CellClick(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellClickEventArgs) Handles oPreview.CellClick
        e.Cancel = True
    End Sub

    Private Sub oPreview_CellCursor(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellCursorEventArgs) Handles oPreview.CellCursor
        e.Cancel = True
    End Sub

    Private Sub oPreview_CellHitTest(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCellHitTestEventArgs) Handles oPreview.CellHitTest
        e.Cancel = True
    End Sub


    Private Sub oPreview_CurrentCellActivating(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridCurrentCellActivatingEventArgs) Handles oPreview.CurrentCellActivating
        e.Cancel = True
    End Sub

    Private Sub oPreview_SelectionChanging(ByVal sender As System.Object, ByVal e As Syncfusion.Windows.Forms.Grid.GridSelectionChangingEventArgs) Handles oPreview.SelectionChanging
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Disabling the label as soon as it gets focus moves focus elsewhere; LostFocus then
    ''' re-enables it, so it keeps its normal look without keeping focus.
    ''' </summary>
    Private Sub LabelText_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelText.GotFocus
        LabelText.Enabled = False
    End Sub

    Private Sub LabelText_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelText.LostFocus
        LabelText.Enabled = True
    End Sub

#End Region

End Class

' Stands in for the outside library's grid control: a control that draws a table of cells, each
' cell a style (text, font, colours, borders, alignment) falling back to a named base style, with
' a current cell, a selection of ranges, in-place editing in a text box and the events the
' program handles.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms

    Public Class CancelMouseEventArgs
        Inherits CancelEventArgs
        Public ReadOnly MouseEventArgs As MouseEventArgs
        Public Sub New(ByVal iArgs As MouseEventArgs)
            MouseEventArgs = iArgs
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Windows.Forms.Grid

    Public Enum GridBorderStyle
        None = 0
        Solid = 1
        Standard = 2
    End Enum

    Public Enum GridHorizontalAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Enum GridVerticalAlignment
        Top = 0
        Middle = 1
        Bottom = 2
    End Enum

    Public Enum GridImageSizeMode
        Normal = 0
        Outset = 1
    End Enum

    Public Enum GridCellAppearance
        Flat = 0
    End Enum

    Public Enum GridSelectionReason
        MouseDown = 0
        MouseMove = 1
        SetCurrentCell = 2
        ArrowKey = 3
        Clear = 4
    End Enum

    Public Enum GridSetCurrentCellOptions
        None = 0
        BeginEndUpdate = 1
    End Enum

    ''' <summary>Designer settings kept as numbers (the designer writes them as CType(n, ...)).</summary>
    <Flags()> Public Enum GridCellActivateAction
        None = 0
    End Enum
    <Flags()> Public Enum GridSelectionFlags
        None = 0
    End Enum
    <Flags()> Public Enum GridControllerOptions
        None = 0
    End Enum
    <Flags()> Public Enum GridResizeCellsBehavior
        None = 0
    End Enum

    ''' <summary>A rectangle of cells (rows and columns, both ends included).</summary>
    Public Class GridRangeInfo
        Public ReadOnly Top As Integer
        Public ReadOnly Left As Integer
        Public ReadOnly Bottom As Integer
        Public ReadOnly Right As Integer

        Private Sub New(ByVal iTop As Integer, ByVal iLeft As Integer, ByVal iBottom As Integer, ByVal iRight As Integer)
            Top = Math.Min(iTop, iBottom)
            Bottom = Math.Max(iTop, iBottom)
            Left = Math.Min(iLeft, iRight)
            Right = Math.Max(iLeft, iRight)
        End Sub

        Public Shared Function Cell(ByVal iRow As Integer, ByVal iCol As Integer) As GridRangeInfo
            Return New GridRangeInfo(iRow, iCol, iRow, iCol)
        End Function

        Public Shared Function Cells(ByVal iTop As Integer, ByVal iLeft As Integer, ByVal iBottom As Integer, ByVal iRight As Integer) As GridRangeInfo
            Return New GridRangeInfo(iTop, iLeft, iBottom, iRight)
        End Function

        ''' <summary>A whole row (up to a large column).</summary>
        Public Shared Function Row(ByVal iRow As Integer) As GridRangeInfo
            ' This gives a block of cells in one row, columns 0 to Integer.MaxValue - 1; the
            ' library's Row gives a range of the row type, not a block of cells.
            Return New GridRangeInfo(iRow, 0, iRow, Integer.MaxValue - 1)
        End Function

        Public ReadOnly Property Width() As Integer
            Get
                Return Right - Left + 1
            End Get
        End Property

        Public ReadOnly Property Height() As Integer
            Get
                Return Bottom - Top + 1
            End Get
        End Property

        Public Function Contains(ByVal iRow As Integer, ByVal iCol As Integer) As Boolean
            Return iRow >= Top AndAlso iRow <= Bottom AndAlso iCol >= Left AndAlso iCol <= Right
        End Function

        Public Function IntersectsWith(ByVal iRange As GridRangeInfo) As Boolean
            If iRange Is Nothing Then Return False
            Return iRange.Left <= Right AndAlso iRange.Right >= Left AndAlso iRange.Top <= Bottom AndAlso iRange.Bottom >= Top
        End Function

        Public Function GetFirstCell(ByRef oRow As Integer, ByRef oCol As Integer) As Boolean
            oRow = Top
            oCol = Left
            Return True
        End Function

        ''' <summary>The next cell, row by row; False after the last one.</summary>
        Public Function GetNextCell(ByRef ioRow As Integer, ByRef ioCol As Integer) As Boolean
            If ioCol < Right Then
                ioCol += 1
                Return True
            End If
            If ioRow < Bottom Then
                ioRow += 1
                ioCol = Left
                Return True
            End If
            Return False
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim lOther As GridRangeInfo = TryCast(obj, GridRangeInfo)
            Return lOther IsNot Nothing AndAlso lOther.Top = Top AndAlso lOther.Left = Left AndAlso lOther.Bottom = Bottom AndAlso lOther.Right = Right
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Top Xor (Left << 8) Xor (Bottom << 16) Xor (Right << 24)
        End Function
    End Class

    Public Class GridRangeInfoList
        Inherits List(Of GridRangeInfo)
        Public Function AnyRangeIntersects(ByVal iRange As GridRangeInfo) As Boolean
            For Each lRange As GridRangeInfo In Me
                If lRange.IntersectsWith(iRange) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class GridBorder
        Public ReadOnly Style As GridBorderStyle
        Public ReadOnly Color As Color
        Public Sub New(ByVal iStyle As GridBorderStyle)
            Me.New(iStyle, SystemColors.ControlDark)
        End Sub
        Public Sub New(ByVal iStyle As GridBorderStyle, ByVal iColor As Color)
            Style = iStyle
            Color = iColor
        End Sub
    End Class

    ''' <summary>The four borders of a cell; unset ones come from the base style.</summary>
    Public Class GridBordersInfo
        Public Left As GridBorder
        Public Top As GridBorder
        Public Right As GridBorder
        Public Bottom As GridBorder
        Public WriteOnly Property All() As GridBorder
            Set(ByVal Value As GridBorder)
                Left = Value
                Top = Value
                Right = Value
                Bottom = Value
            End Set
        End Property
    End Class

    ''' <summary>The font of a cell; unset parts come from the base style.</summary>
    Public Class GridFontInfo
        Public Facename As String
        Public Size As Single
        Friend mBold As Nullable(Of Boolean)
        Public Property Bold() As Boolean
            Get
                Return mBold.HasValue AndAlso mBold.Value
            End Get
            Set(ByVal Value As Boolean)
                mBold = Value
            End Set
        End Property
        ''' <summary>The drawing font of the style this belongs to.</summary>
        Public GdipFont As Font
    End Class

    ''' <summary>Settings of a style property kept by the library for the Tag of all styles.</summary>
    Public Class StyleInfoProperty
        Public IsCloneable As Boolean = True
        Public IsDisposable As Boolean = True
    End Class

    Public Class GridStyleInfoStore
        Public Shared ReadOnly TagProperty As New StyleInfoProperty()
    End Class

    ''' <summary>The style of a cell; what is not set comes from its base style, then from "Standard".</summary>
    Public Class GridStyleInfo
        Friend mValues As New Dictionary(Of String, Object)
        Friend mGrid As GridControl
        Private mFont As New GridFontInfo()
        ''' <summary>The cell this style belongs to; Nothing for base and free styles.</summary>
        Public CellIdentity As GridCellIdentity
        Private mBorders As New GridBordersInfo()
        Public Tag As Object

        Public Sub New()
        End Sub

        Private Function GetValue(ByVal iName As String, ByVal iDefault As Object) As Object
            Dim lValue As Object = Nothing
            If mValues.TryGetValue(iName, lValue) Then Return lValue
            Dim lBase As GridStyleInfo = BaseStyleInfo()
            If lBase IsNot Nothing Then Return lBase.GetValue(iName, iDefault)
            Return iDefault
        End Function

        Private Sub SetValue(ByVal iName As String, ByVal iValue As Object)
            mValues(iName) = iValue
            If mGrid IsNot Nothing Then mGrid.Invalidate()
        End Sub

        Friend Function BaseStyleInfo() As GridStyleInfo
            If mGrid Is Nothing Then Return Nothing
            Dim lName As String = Nothing
            Dim lValue As Object = Nothing
            If mValues.TryGetValue("BaseStyle", lValue) Then lName = CStr(lValue)
            If String.IsNullOrEmpty(lName) Then
                If mGrid.BaseStylesMap.IsStandard(Me) Then Return Nothing
                lName = "Standard"
            End If
            Dim lBase As GridBaseStyle = mGrid.BaseStylesMap.Find(lName)
            If lBase Is Nothing OrElse lBase.StyleInfo Is Me Then Return Nothing
            Return lBase.StyleInfo
        End Function

        Public Property Text() As String
            Get
                Return CStr(GetValue("Text", ""))
            End Get
            Set(ByVal Value As String)
                SetValue("Text", Value)
            End Set
        End Property

        Public Property BaseStyle() As String
            Get
                Return CStr(GetValue("BaseStyle", ""))
            End Get
            Set(ByVal Value As String)
                SetValue("BaseStyle", Value)
            End Set
        End Property

        Public Sub ResetBaseStyle()
            mValues.Remove("BaseStyle")
        End Sub

        Public Property CellTipText() As String
            Get
                Return CStr(GetValue("CellTipText", ""))
            End Get
            Set(ByVal Value As String)
                SetValue("CellTipText", Value)
            End Set
        End Property

        Public Property CellType() As String
            Get
                Return CStr(GetValue("CellType", "TextBox"))
            End Get
            Set(ByVal Value As String)
                SetValue("CellType", Value)
            End Set
        End Property

        Public Property ImageIndex() As Integer
            Get
                Return CInt(GetValue("ImageIndex", -1))
            End Get
            Set(ByVal Value As Integer)
                SetValue("ImageIndex", Value)
            End Set
        End Property

        Public Property ImageList() As ImageList
            Get
                Return CType(GetValue("ImageList", Nothing), ImageList)
            End Get
            Set(ByVal Value As ImageList)
                SetValue("ImageList", Value)
            End Set
        End Property

        Public Property ImageSizeMode() As GridImageSizeMode
            Get
                Return CType(GetValue("ImageSizeMode", GridImageSizeMode.Normal), GridImageSizeMode)
            End Get
            Set(ByVal Value As GridImageSizeMode)
                SetValue("ImageSizeMode", Value)
            End Set
        End Property

        Public Property HorizontalAlignment() As GridHorizontalAlignment
            Get
                Return CType(GetValue("HorizontalAlignment", GridHorizontalAlignment.Left), GridHorizontalAlignment)
            End Get
            Set(ByVal Value As GridHorizontalAlignment)
                SetValue("HorizontalAlignment", Value)
            End Set
        End Property

        Public Property VerticalAlignment() As GridVerticalAlignment
            Get
                Return CType(GetValue("VerticalAlignment", GridVerticalAlignment.Top), GridVerticalAlignment)
            End Get
            Set(ByVal Value As GridVerticalAlignment)
                SetValue("VerticalAlignment", Value)
            End Set
        End Property

        Public Property Interior() As Syncfusion.Drawing.BrushInfo
            Get
                Return CType(GetValue("Interior", Nothing), Syncfusion.Drawing.BrushInfo)
            End Get
            Set(ByVal Value As Syncfusion.Drawing.BrushInfo)
                SetValue("Interior", Value)
            End Set
        End Property

        Public Property BackColor() As Color
            Get
                Dim lInterior As Syncfusion.Drawing.BrushInfo = Interior
                If lInterior Is Nothing Then Return SystemColors.Window
                Return lInterior.BackColor
            End Get
            Set(ByVal Value As Color)
                Interior = New Syncfusion.Drawing.BrushInfo(Value)
            End Set
        End Property

        Public Property WrapText() As Boolean
            Get
                Return CBool(GetValue("WrapText", True))
            End Get
            Set(ByVal Value As Boolean)
                SetValue("WrapText", Value)
            End Set
        End Property

        Public Property AllowEnter() As Boolean
            Get
                Return CBool(GetValue("AllowEnter", False))
            End Get
            Set(ByVal Value As Boolean)
                SetValue("AllowEnter", Value)
            End Set
        End Property

        Public Property [ReadOnly]() As Boolean
            Get
                Return CBool(GetValue("ReadOnly", False))
            End Get
            Set(ByVal Value As Boolean)
                SetValue("ReadOnly", Value)
            End Set
        End Property

        Public Property Trimming() As StringTrimming
            Get
                Return CType(GetValue("Trimming", StringTrimming.None), StringTrimming)
            End Get
            Set(ByVal Value As StringTrimming)
                SetValue("Trimming", Value)
            End Set
        End Property

        Public Property CellAppearance() As GridCellAppearance
            Get
                Return CType(GetValue("CellAppearance", GridCellAppearance.Flat), GridCellAppearance)
            End Get
            Set(ByVal Value As GridCellAppearance)
                SetValue("CellAppearance", Value)
            End Set
        End Property

        Public ReadOnly Property Font() As GridFontInfo
            Get
                mFont.GdipFont = DrawingFont()
                Return mFont
            End Get
        End Property

        Public ReadOnly Property Borders() As GridBordersInfo
            Get
                Return mBorders
            End Get
        End Property

        ''' <summary>The font to draw with: face and boldness from this style or its bases.</summary>
        Friend Function DrawingFont() As Font
            Dim lFace As String = Nothing
            Dim lBold As Nullable(Of Boolean)
            Dim lStyle As GridStyleInfo = Me
            While lStyle IsNot Nothing
                If lFace Is Nothing AndAlso Not String.IsNullOrEmpty(lStyle.mFont.Facename) Then lFace = lStyle.mFont.Facename
                If Not lBold.HasValue AndAlso lStyle.mFont.mBold.HasValue Then lBold = lStyle.mFont.mBold
                lStyle = lStyle.BaseStyleInfo()
            End While
            Dim lBase As Font = If(mGrid IsNot Nothing, mGrid.Font, Control.DefaultFont)
            Dim lFontStyle As FontStyle = If(lBold.HasValue AndAlso lBold.Value, FontStyle.Bold, FontStyle.Regular)
            If lFace Is Nothing AndAlso lFontStyle = lBase.Style Then Return lBase
            Return New Font(If(lFace, lBase.FontFamily.Name), lBase.Size, lFontStyle)
        End Function

        Friend Function Border(ByVal iSide As Integer) As GridBorder
            Dim lStyle As GridStyleInfo = Me
            While lStyle IsNot Nothing
                Dim lBorder As GridBorder = Nothing
                Select Case iSide
                    Case 0 : lBorder = lStyle.mBorders.Left
                    Case 1 : lBorder = lStyle.mBorders.Top
                    Case 2 : lBorder = lStyle.mBorders.Right
                    Case 3 : lBorder = lStyle.mBorders.Bottom
                End Select
                If lBorder IsNot Nothing Then Return lBorder
                lStyle = lStyle.BaseStyleInfo()
            End While
            Return Nothing
        End Function

        ''' <summary>Takes over what iStyle sets.</summary>
        Friend Sub Merge(ByVal iStyle As GridStyleInfo)
            For Each lPair As KeyValuePair(Of String, Object) In iStyle.mValues
                mValues(lPair.Key) = lPair.Value
            Next
            If iStyle.mFont.mBold.HasValue Then mFont.mBold = iStyle.mFont.mBold
            If Not String.IsNullOrEmpty(iStyle.mFont.Facename) Then mFont.Facename = iStyle.mFont.Facename
            If iStyle.mBorders.Left IsNot Nothing Then mBorders.Left = iStyle.mBorders.Left
            If iStyle.mBorders.Top IsNot Nothing Then mBorders.Top = iStyle.mBorders.Top
            If iStyle.mBorders.Right IsNot Nothing Then mBorders.Right = iStyle.mBorders.Right
            If iStyle.mBorders.Bottom IsNot Nothing Then mBorders.Bottom = iStyle.mBorders.Bottom
            If iStyle.Tag IsNot Nothing Then Tag = iStyle.Tag
        End Sub
    End Class

    Public Class GridBaseStyle
        Public Name As String = ""
        Public ReadOnly StyleInfo As New GridStyleInfo()
    End Class

    ''' <summary>The named base styles of a grid.</summary>
    Public Class GridBaseStylesMap
        Private mGrid As GridControl
        Private mStyles As New List(Of GridBaseStyle)

        Friend Sub New(ByVal iGrid As GridControl)
            mGrid = iGrid
        End Sub

        Public Sub AddRange(ByVal iStyles() As GridBaseStyle)
            For Each lStyle As GridBaseStyle In iStyles
                Dim lOld As GridBaseStyle = Find(lStyle.Name)
                If lOld IsNot Nothing Then mStyles.Remove(lOld)
                lStyle.StyleInfo.mGrid = mGrid
                mStyles.Add(lStyle)
            Next
        End Sub

        Friend Function Find(ByVal iName As String) As GridBaseStyle
            For Each lStyle As GridBaseStyle In mStyles
                If String.Equals(lStyle.Name, iName, StringComparison.OrdinalIgnoreCase) Then Return lStyle
            Next
            Return Nothing
        End Function

        Friend Function IsStandard(ByVal iStyle As GridStyleInfo) As Boolean
            Dim lStandard As GridBaseStyle = Find("Standard")
            Return lStandard IsNot Nothing AndAlso lStandard.StyleInfo Is iStyle
        End Function

        ''' <summary>The base style of that name, made when missing.</summary>
        Default Public ReadOnly Property Item(ByVal iName As String) As GridBaseStyle
            Get
                Dim lStyle As GridBaseStyle = Find(iName)
                If lStyle Is Nothing Then
                    lStyle = New GridBaseStyle()
                    lStyle.Name = iName
                    lStyle.StyleInfo.mGrid = mGrid
                    mStyles.Add(lStyle)
                End If
                Return lStyle
            End Get
        End Property
    End Class

    Public Class GridColWidth
        Public ReadOnly Index As Integer
        Public ReadOnly Size As Integer
        Public Sub New(ByVal iIndex As Integer, ByVal iSize As Integer)
            Index = iIndex
            Size = iSize
        End Sub
    End Class

    Public Class GridColWidthEntries
        Private mGrid As GridControl
        Friend Sub New(ByVal iGrid As GridControl)
            mGrid = iGrid
        End Sub
        Public Sub AddRange(ByVal iEntries() As GridColWidth)
            For Each lEntry As GridColWidth In iEntries
                mGrid.mColWidths(lEntry.Index) = lEntry.Size
            Next
        End Sub
    End Class

    ''' <summary>Frozen count and hidden flags of the rows (or the columns).</summary>
    Public Class GridRowColOperations
        Private mGrid As GridControl
        Private mHidden As New Dictionary(Of Integer, Boolean)
        ''' <summary>
        ''' FrozenCount is only stored: nothing here keeps frozen rows or columns in place while
        ''' scrolling, as the library does.
        ''' </summary>
        Public FrozenCount As Integer
        Friend Sub New(ByVal iGrid As GridControl)
            mGrid = iGrid
        End Sub
        Public Property Hidden(ByVal iIndex As Integer) As Boolean
            Get
                Dim lHidden As Boolean
                mHidden.TryGetValue(iIndex, lHidden)
                Return lHidden
            End Get
            Set(ByVal Value As Boolean)
                mHidden(iIndex) = Value
                mGrid.Relayout()
            End Set
        End Property
    End Class

    Public Class GridRowHeights
        Private mGrid As GridControl
        Friend Sub New(ByVal iGrid As GridControl)
            mGrid = iGrid
        End Sub
        ''' <summary>Makes the rows of the range as high as their texts need.</summary>
        Public Sub ResizeToFit(ByVal iRange As GridRangeInfo)
            mGrid.FitRows(iRange)
        End Sub
    End Class

    Public Class GridProperties
        Public ColHeaders As Boolean = True
        Public RowHeaders As Boolean = True
    End Class

    ''' <summary>The selected ranges of a grid.</summary>
    Public Class GridSelections
        Private mGrid As GridControl
        Private mRanges As New GridRangeInfoList()
        Friend Sub New(ByVal iGrid As GridControl)
            mGrid = iGrid
        End Sub

        Public ReadOnly Property Ranges() As GridRangeInfoList
            Get
                Return mRanges
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mRanges.Count
            End Get
        End Property

        Public Sub Add(ByVal iRange As GridRangeInfo)
            mGrid.ChangeSelection(iRange, GridSelectionReason.SetCurrentCell, False)
        End Sub

        Public Sub Clear()
            Clear(True)
        End Sub

        Public Sub Clear(ByVal iRaiseEvents As Boolean)
            mGrid.ClearSelection(iRaiseEvents)
        End Sub

        Friend Sub SetRanges(ByVal iRanges As IEnumerable(Of GridRangeInfo))
            mRanges = New GridRangeInfoList()
            mRanges.AddRange(iRanges)
        End Sub

        ''' <summary>The selected ranges; with none, the current cell when iConsiderCurrentCell.</summary>
        Public Sub GetSelectedRanges(ByRef oRanges As GridRangeInfoList, ByVal iConsiderCurrentCell As Boolean)
            oRanges = New GridRangeInfoList()
            oRanges.AddRange(mRanges)
            If oRanges.Count = 0 AndAlso iConsiderCurrentCell AndAlso mGrid.CurrentCell.RowIndex >= 0 Then oRanges.Add(mGrid.CurrentCell.RangeInfo)
        End Sub
    End Class

    Public Class GridCurrentCell
        Private mGrid As GridControl
        Friend mRow As Integer = -1
        Friend mCol As Integer = -1
        Friend Sub New(ByVal iGrid As GridControl)
            mGrid = iGrid
        End Sub
        Public ReadOnly Property RowIndex() As Integer
            Get
                Return mRow
            End Get
        End Property
        Public ReadOnly Property ColIndex() As Integer
            Get
                Return mCol
            End Get
        End Property
        Public ReadOnly Property RangeInfo() As GridRangeInfo
            Get
                Return GridRangeInfo.Cell(mRow, mCol)
            End Get
        End Property
        ''' <summary>Makes a cell the current one; False when CurrentCellActivating cancels.</summary>
        Public Function MoveTo(ByVal iRow As Integer, ByVal iCol As Integer, ByVal iOptions As GridSetCurrentCellOptions, ByVal iScrollInView As Boolean) As Boolean
            Return mGrid.SetCurrentCell(iRow, iCol, iScrollInView)
        End Function
    End Class

    ''' <summary>Where a cell style sits in its grid.</summary>
    Public Class GridCellIdentity
        Public ReadOnly RowIndex As Integer
        Public ReadOnly ColIndex As Integer
        Friend Sub New(ByVal iRow As Integer, ByVal iCol As Integer)
            RowIndex = iRow
            ColIndex = iCol
        End Sub
    End Class

    Public Class GridCellView
        Public ReadOnly StyleInfo As GridStyleInfo
        Friend Sub New(ByVal iStyle As GridStyleInfo)
            StyleInfo = iStyle
        End Sub
    End Class

    Public Class GridCurrentCellInfo
        Public ReadOnly CellView As GridCellView
        Friend Sub New(ByVal iStyle As GridStyleInfo)
            CellView = New GridCellView(iStyle)
        End Sub
    End Class

#Region "Event arguments"
    Public Class GridCellClickEventArgs
        Inherits CancelEventArgs
        Public ReadOnly RowIndex As Integer
        Public ReadOnly ColIndex As Integer
        Public ReadOnly MouseEventArgs As MouseEventArgs
        Public Sub New(ByVal iRow As Integer, ByVal iCol As Integer, ByVal iArgs As MouseEventArgs)
            RowIndex = iRow
            ColIndex = iCol
            MouseEventArgs = iArgs
        End Sub
    End Class
    Public Delegate Sub GridCellClickEventHandler(ByVal sender As Object, ByVal e As GridCellClickEventArgs)

    Public Class GridCellCursorEventArgs
        Inherits CancelEventArgs
        Public ReadOnly RowIndex As Integer
        Public ReadOnly ColIndex As Integer
        Public Cursor As Cursor
        Public Sub New(ByVal iRow As Integer, ByVal iCol As Integer, ByVal iCursor As Cursor)
            RowIndex = iRow
            ColIndex = iCol
            Cursor = iCursor
        End Sub
    End Class

    Public Class GridCellHitTestEventArgs
        Inherits CancelEventArgs
        Public ReadOnly RowIndex As Integer
        Public ReadOnly ColIndex As Integer
        Public Sub New(ByVal iRow As Integer, ByVal iCol As Integer)
            RowIndex = iRow
            ColIndex = iCol
        End Sub
    End Class

    Public Class GridCurrentCellActivatingEventArgs
        Inherits CancelEventArgs
        Public ReadOnly RowIndex As Integer
        Public ReadOnly ColIndex As Integer
        Public Sub New(ByVal iRow As Integer, ByVal iCol As Integer)
            RowIndex = iRow
            ColIndex = iCol
        End Sub
    End Class

    Public Class GridSelectionChangingEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Range As GridRangeInfo
        Public ReadOnly Reason As GridSelectionReason
        Public Sub New(ByVal iRange As GridRangeInfo, ByVal iReason As GridSelectionReason)
            Range = iRange
            Reason = iReason
        End Sub
    End Class

    Public Class GridSelectionChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Range As GridRangeInfo
        Public ReadOnly Reason As GridSelectionReason
        Public Sub New(ByVal iRange As GridRangeInfo, ByVal iReason As GridSelectionReason)
            Range = iRange
            Reason = iReason
        End Sub
    End Class

    Public Class GridDrawCellEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Graphics As Graphics
        Public ReadOnly Bounds As Rectangle
        Public ReadOnly RowIndex As Integer
        Public ReadOnly ColIndex As Integer
        Public ReadOnly Style As GridStyleInfo
        Public Sub New(ByVal iGraphics As Graphics, ByVal iBounds As Rectangle, ByVal iRow As Integer, ByVal iCol As Integer, ByVal iStyle As GridStyleInfo)
            Graphics = iGraphics
            Bounds = iBounds
            RowIndex = iRow
            ColIndex = iCol
            Style = iStyle
        End Sub
    End Class

    Public Class GridDrawCellDisplayTextEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Graphics As Graphics
        Public ReadOnly DisplayText As String
        Public ReadOnly TextRectangle As Rectangle
        Public ReadOnly Style As GridStyleInfo
        Public Sub New(ByVal iGraphics As Graphics, ByVal iText As String, ByVal iRect As Rectangle, ByVal iStyle As GridStyleInfo)
            Graphics = iGraphics
            DisplayText = iText
            TextRectangle = iRect
            Style = iStyle
        End Sub
    End Class

    Public Class GridDrawCurrentCellBorderEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Graphics As Graphics
        Public ReadOnly Bounds As Rectangle
        Public Sub New(ByVal iGraphics As Graphics, ByVal iBounds As Rectangle)
            Graphics = iGraphics
            Bounds = iBounds
        End Sub
    End Class

    Public Class GridCurrentCellControlKeyMessageEventArgs
        Inherits EventArgs
        Public ReadOnly KeyData As Keys
        Public Handled As Boolean
        Public Sub New(ByVal iKeyData As Keys)
            KeyData = iKeyData
        End Sub
    End Class

    Public Class GridCutPasteEventArgs
        Inherits EventArgs
        Public Handled As Boolean
        Public Result As Boolean = True
    End Class
    Public Delegate Sub GridCutPasteEventHandler(ByVal sender As Object, ByVal e As GridCutPasteEventArgs)
#End Region

    ''' <summary>A table of styled cells drawn by itself, scrolling, selecting and editing.</summary>
    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize

        Private mCells As New Dictionary(Of Long, GridStyleInfo)
        Private mRowCount As Integer
        Private mColCount As Integer
        Friend mColWidths As New Dictionary(Of Integer, Integer)
        Private mRowHeights As New Dictionary(Of Integer, Integer)
        Private mBaseStyles As GridBaseStylesMap
        Private mRows As GridRowColOperations
        Private mCols As GridRowColOperations
        Private mSelections As GridSelections
        Private mCurrentCell As GridCurrentCell
        Private mEditor As TextBox
        Private mAnchor As GridRangeInfo
        Private mInit As Integer
        Private mToolTip As New ToolTip()
        Private mTipCell As Long = -1

        Public ReadOnly Properties As New GridProperties()
        Public ReadOnly ColWidthEntries As GridColWidthEntries
        Public ReadOnly RowHeights As GridRowHeights
        Public DefaultColWidth As Integer = 65
        Public DefaultRowHeight As Integer = 20
        Public [ReadOnly] As Boolean
        ''' <summary>
        ''' ActivateCurrentCellBehavior is kept but never read; editing here always starts on a
        ''' second left click on the current cell or on F2, whereas the library starts editing as
        ''' this setting says.
        ''' </summary>
        Public ActivateCurrentCellBehavior As GridCellActivateAction
        Public AllowSelection As GridSelectionFlags = CType(-1, GridSelectionFlags)
        Public AlphaBlendSelectionColor As Color = Color.FromArgb(64, SystemColors.Highlight)
        Public ControllerOptions As GridControllerOptions
        Public DefaultGridBorderStyle As GridBorderStyle = GridBorderStyle.Solid
        Public HorizontalScrollTips As Boolean
        Public HorizontalThumbTrack As Boolean
        Public VerticalScrollTips As Boolean
        Public VerticalThumbTrack As Boolean
        Public MinResizeColSize As Integer
        Public MinResizeRowSize As Integer
        ''' <summary>
        ''' Header numbers are never drawn: row 0 and column 0 are painted like any other cell, from
        ''' their own styles, while the library draws numbered header cells.
        ''' </summary>
        Public NumberedColHeaders As Boolean = True
        Public NumberedRowHeaders As Boolean = True
        Public ResizeColsBehavior As GridResizeCellsBehavior
        Public ResizeRowsBehavior As GridResizeCellsBehavior
        Public SelectCellsMouseButtonsMask As MouseButtons = MouseButtons.Left
        Public SmartSizeBox As Boolean

        Public Event CellClick As GridCellClickEventHandler
        Public Event CellDoubleClick As GridCellClickEventHandler
        Public Event CellCursor As EventHandler(Of GridCellCursorEventArgs)
        Public Event CellHitTest As EventHandler(Of GridCellHitTestEventArgs)
        Public Event CurrentCellActivating As EventHandler(Of GridCurrentCellActivatingEventArgs)
        Public Event SelectionChanging As EventHandler(Of GridSelectionChangingEventArgs)
        Public Event SelectionChanged As EventHandler(Of GridSelectionChangedEventArgs)
        Public Event ClipboardCanCopy As GridCutPasteEventHandler
        Public Event ClipboardCanCut As GridCutPasteEventHandler
        Public Event ClipboardCanPaste As GridCutPasteEventHandler

        Public Sub New()
            mBaseStyles = New GridBaseStylesMap(Me)
            mRows = New GridRowColOperations(Me)
            mCols = New GridRowColOperations(Me)
            mSelections = New GridSelections(Me)
            mCurrentCell = New GridCurrentCell(Me)
            ColWidthEntries = New GridColWidthEntries(Me)
            RowHeights = New GridRowHeights(Me)
            DoubleBuffered = True
            AutoScroll = True
            BackColor = SystemColors.Window
            SetStyle(ControlStyles.Selectable, True)
            mBaseStyles("Standard").StyleInfo.Interior = New Syncfusion.Drawing.BrushInfo(SystemColors.Window)
        End Sub

#Region "Cells and layout"
        Public Property RowCount() As Integer
            Get
                Return mRowCount
            End Get
            Set(ByVal Value As Integer)
                mRowCount = Math.Max(0, Value)
                Relayout()
            End Set
        End Property

        Public Property ColCount() As Integer
            Get
                Return mColCount
            End Get
            Set(ByVal Value As Integer)
                mColCount = Math.Max(0, Value)
                Relayout()
            End Set
        End Property

        Public ReadOnly Property BaseStylesMap() As GridBaseStylesMap
            Get
                Return mBaseStyles
            End Get
        End Property

        Public ReadOnly Property Rows() As GridRowColOperations
            Get
                Return mRows
            End Get
        End Property

        Public ReadOnly Property Cols() As GridRowColOperations
            Get
                Return mCols
            End Get
        End Property

        Public ReadOnly Property Selections() As GridSelections
            Get
                Return mSelections
            End Get
        End Property

        Public ReadOnly Property CurrentCell() As GridCurrentCell
            Get
                Return mCurrentCell
            End Get
        End Property

        Public ReadOnly Property CurrentCellInfo() As GridCurrentCellInfo
            Get
                Return New GridCurrentCellInfo(Item(mCurrentCell.mRow, mCurrentCell.mCol))
            End Get
        End Property

        Public ReadOnly Property GridCellsRange() As GridRangeInfo
            Get
                Return GridRangeInfo.Cells(0, 0, mRowCount, mColCount)
            End Get
        End Property

        Private Shared Function KeyOf(ByVal iRow As Integer, ByVal iCol As Integer) As Long
            Return (CLng(iRow) << 32) Or (CLng(iCol) And &HFFFFFFFFL)
        End Function

        ''' <summary>The style of a cell, made when first asked for.</summary>
        Default Public ReadOnly Property Item(ByVal iRow As Integer, ByVal iCol As Integer) As GridStyleInfo
            Get
                Dim lStyle As GridStyleInfo = Nothing
                Dim lKey As Long = KeyOf(iRow, iCol)
                If Not mCells.TryGetValue(lKey, lStyle) Then
                    lStyle = New GridStyleInfo()
                    lStyle.mGrid = Me
                    lStyle.CellIdentity = New GridCellIdentity(iRow, iCol)
                    mCells(lKey) = lStyle
                End If
                Return lStyle
            End Get
        End Property

        ''' <summary>Forgets the styles of the cells in the range.</summary>
        Public Sub ClearCells(ByVal iRange As GridRangeInfo, ByVal iClearStyle As Boolean)
            ' iClearStyle is ignored, so each cell in the range loses its whole style, text
            ' included; in the library, False clears only the cell values and keeps the style.
            For Each lKey As Long In New List(Of Long)(mCells.Keys)
                If iRange.Contains(CInt(lKey >> 32), CInt(lKey And &HFFFFFFFFL)) Then mCells.Remove(lKey)
            Next
            Invalidate()
        End Sub

        ''' <summary>Gives the cells of the range what iStyle sets.</summary>
        Public Sub ChangeCells(ByVal iRange As GridRangeInfo, ByVal iStyle As GridStyleInfo)
            For lRow As Integer = iRange.Top To Math.Min(iRange.Bottom, mRowCount)
                For lCol As Integer = iRange.Left To Math.Min(iRange.Right, mColCount)
                    Item(lRow, lCol).Merge(iStyle)
                Next
            Next
            Invalidate()
        End Sub

        Private Function FirstRow() As Integer
            Return If(Properties.ColHeaders, 0, 1)
        End Function

        Private Function FirstCol() As Integer
            Return If(Properties.RowHeaders, 0, 1)
        End Function

        Private Function ColWidth(ByVal iCol As Integer) As Integer
            If mCols.Hidden(iCol) Then Return 0
            Dim lWidth As Integer
            If mColWidths.TryGetValue(iCol, lWidth) Then Return lWidth
            Return DefaultColWidth
        End Function

        Private Function RowHeight(ByVal iRow As Integer) As Integer
            If mRows.Hidden(iRow) Then Return 0
            Dim lHeight As Integer
            If mRowHeights.TryGetValue(iRow, lHeight) Then Return lHeight
            Return DefaultRowHeight
        End Function

        Private Function ColLeft(ByVal iCol As Integer) As Integer
            Dim lX As Integer = 0
            For lCol As Integer = FirstCol() To iCol - 1
                lX += ColWidth(lCol)
            Next
            Return lX
        End Function

        Private Function RowTop(ByVal iRow As Integer) As Integer
            Dim lY As Integer = 0
            For lRow As Integer = FirstRow() To iRow - 1
                lY += RowHeight(lRow)
            Next
            Return lY
        End Function

        ''' <summary>The rectangle of a cell in client coordinates.</summary>
        Private Function RangeInfoToRectangle(ByVal iRange As GridRangeInfo) As Rectangle
            Dim lOffset As Point = AutoScrollPosition
            Return New Rectangle(ColLeft(iRange.Left) + lOffset.X, RowTop(iRange.Top) + lOffset.Y, _
                                 ColLeft(iRange.Right + 1) - ColLeft(iRange.Left), RowTop(iRange.Bottom + 1) - RowTop(iRange.Top))
        End Function

        Friend Sub Relayout()
            If mInit > 0 Then Return
            AutoScrollMinSize = New Size(ColLeft(mColCount + 1), RowTop(mRowCount + 1))
            Invalidate()
        End Sub

        Friend Sub FitRows(ByVal iRange As GridRangeInfo)
            Using lGraphics As Graphics = CreateGraphics()
                For lRow As Integer = Math.Max(iRange.Top, FirstRow()) To Math.Min(iRange.Bottom, mRowCount)
                    Dim lHeight As Integer = DefaultRowHeight
                    For lCol As Integer = FirstCol() To mColCount
                        Dim lStyle As GridStyleInfo = Nothing
                        If Not mCells.TryGetValue(KeyOf(lRow, lCol), lStyle) OrElse lStyle.Text = "" Then Continue For
                        Dim lWidth As Integer = If(lStyle.WrapText, Math.Max(1, ColWidth(lCol) - 4), Integer.MaxValue)
                        Dim lSize As SizeF = lGraphics.MeasureString(lStyle.Text, lStyle.DrawingFont(), lWidth)
                        lHeight = Math.Max(lHeight, CInt(Math.Ceiling(lSize.Height)) + 6)
                    Next
                    mRowHeights(lRow) = lHeight
                Next
            End Using
            Relayout()
        End Sub

        ''' <summary>The cell at a client point; -1 where there is none.</summary>
        Public Function PointToRowCol(ByVal iPoint As Point, ByRef oRow As Integer, ByRef oCol As Integer) As Boolean
            Dim lX As Integer = iPoint.X - AutoScrollPosition.X
            Dim lY As Integer = iPoint.Y - AutoScrollPosition.Y
            oRow = -1
            oCol = -1
            Dim lTop As Integer = 0
            For lRow As Integer = FirstRow() To mRowCount
                Dim lHeight As Integer = RowHeight(lRow)
                If lY >= lTop AndAlso lY < lTop + lHeight Then oRow = lRow
                lTop += lHeight
            Next
            Dim lLeft As Integer = 0
            For lCol As Integer = FirstCol() To mColCount
                Dim lWidth As Integer = ColWidth(lCol)
                If lX >= lLeft AndAlso lX < lLeft + lWidth Then oCol = lCol
                lLeft += lWidth
            Next
            Return oRow >= 0 AndAlso oCol >= 0
        End Function

        Public Sub ScrollCellInView(ByVal iRange As GridRangeInfo)
            Dim lBounds As Rectangle = RangeInfoToRectangle(iRange)
            Dim lScroll As Point = New Point(-AutoScrollPosition.X, -AutoScrollPosition.Y)
            If lBounds.Right > ClientSize.Width Then lScroll.X += lBounds.Right - ClientSize.Width
            If lBounds.Left < 0 Then lScroll.X += lBounds.Left
            If lBounds.Bottom > ClientSize.Height Then lScroll.Y += lBounds.Bottom - ClientSize.Height
            If lBounds.Top < 0 Then lScroll.Y += lBounds.Top
            AutoScrollPosition = lScroll
        End Sub

        Public ReadOnly Property Initializing() As Boolean
            Get
                Return mInit > 0
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            mInit += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If mInit > 0 Then mInit -= 1
            Relayout()
        End Sub
#End Region

#Region "Current cell and selection"
        Friend Function SetCurrentCell(ByVal iRow As Integer, ByVal iCol As Integer, ByVal iScrollInView As Boolean) As Boolean
            If iRow = mCurrentCell.mRow AndAlso iCol = mCurrentCell.mCol Then Return True
            Dim lArgs As New GridCurrentCellActivatingEventArgs(iRow, iCol)
            RaiseEvent CurrentCellActivating(Me, lArgs)
            If lArgs.Cancel Then Return False
            If IsEditing Then EndEditing(True)
            mCurrentCell.mRow = iRow
            mCurrentCell.mCol = iCol
            If iScrollInView AndAlso iRow >= 0 AndAlso iCol >= 0 Then ScrollCellInView(GridRangeInfo.Cell(iRow, iCol))
            OnCurrentCellActivated(EventArgs.Empty)
            Invalidate()
            Return True
        End Function

        ''' <summary>Adds a range to the selection (or, with iReplace, replaces it), after SelectionChanging lets it.</summary>
        Friend Sub ChangeSelection(ByVal iRange As GridRangeInfo, ByVal iReason As GridSelectionReason, ByVal iReplace As Boolean)
            ' Only GridSelectionFlags.None is tested, so any other value allows every kind of
            ' selection; the library checks each flag for the kind of selection asked for.
            If AllowSelection = GridSelectionFlags.None AndAlso iReason <> GridSelectionReason.SetCurrentCell Then Return
            Dim lArgs As New GridSelectionChangingEventArgs(iRange, iReason)
            OnSelectionChanging(lArgs)
            If lArgs.Cancel Then Return
            Dim lRanges As New GridRangeInfoList()
            If Not iReplace Then lRanges.AddRange(mSelections.Ranges)
            If Not lRanges.Contains(iRange) Then lRanges.Add(iRange)
            mSelections.SetRanges(lRanges)
            Invalidate()
            OnSelectionChanged(New GridSelectionChangedEventArgs(iRange, iReason))
        End Sub

        Friend Sub ClearSelection(ByVal iRaiseEvents As Boolean)
            If mSelections.Count = 0 Then Return
            Dim lAll As GridRangeInfo = GridCellsRange
            If iRaiseEvents Then
                Dim lArgs As New GridSelectionChangingEventArgs(lAll, GridSelectionReason.Clear)
                OnSelectionChanging(lArgs)
                If lArgs.Cancel Then Return
            End If
            mSelections.SetRanges(New GridRangeInfo() {})
            Invalidate()
            If iRaiseEvents Then OnSelectionChanged(New GridSelectionChangedEventArgs(lAll, GridSelectionReason.Clear))
        End Sub

        Protected Overridable Sub OnSelectionChanging(ByVal e As GridSelectionChangingEventArgs)
            RaiseEvent SelectionChanging(Me, e)
        End Sub

        Protected Overridable Sub OnSelectionChanged(ByVal e As GridSelectionChangedEventArgs)
            RaiseEvent SelectionChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Raises nothing here; the library's OnCurrentCellActivated raises the
        ''' CurrentCellActivated event.
        ''' </summary>
        Protected Overridable Sub OnCurrentCellActivated(ByVal e As EventArgs)
        End Sub
#End Region

#Region "Mouse and keys"
        ''' <summary>
        ''' This and OnGridControlMouseUp raise no event here, so only an override can cancel; the
        ''' library raises GridControlMouseDown and GridControlMouseUp from them.
        ''' </summary>
        Protected Overridable Sub OnGridControlMouseDown(ByVal e As CancelMouseEventArgs)
        End Sub

        Protected Overridable Sub OnGridControlMouseUp(ByVal e As CancelMouseEventArgs)
        End Sub

        Protected Overridable Sub OnCellClick(ByVal e As GridCellClickEventArgs)
            RaiseEvent CellClick(Me, e)
        End Sub

        Protected Overridable Sub OnCellDoubleClick(ByVal e As GridCellClickEventArgs)
            RaiseEvent CellDoubleClick(Me, e)
        End Sub

        Private mWasCurrent As Boolean

        ''' <summary>A click makes the cell current and selects it (Ctrl adds, Shift extends).</summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            Dim lArgs As New CancelMouseEventArgs(e)
            OnGridControlMouseDown(lArgs)
            If lArgs.Cancel Then Return
            Dim lRow, lCol As Integer
            If Not PointToRowCol(e.Location, lRow, lCol) Then Return
            Dim lHit As New GridCellHitTestEventArgs(lRow, lCol)
            RaiseEvent CellHitTest(Me, lHit)
            If lHit.Cancel Then Return
            mWasCurrent = lRow = mCurrentCell.mRow AndAlso lCol = mCurrentCell.mCol
            If (e.Button And SelectCellsMouseButtonsMask) = 0 Then Return
            If e.Clicks > 1 Then Return
            Dim lClick As New GridCellClickEventArgs(lRow, lCol, e)
            OnCellClick(lClick)
            If lClick.Cancel Then Return
            Dim lCell As GridRangeInfo = GridRangeInfo.Cell(lRow, lCol)
            If (ModifierKeys And Keys.Shift) = Keys.Shift AndAlso mAnchor IsNot Nothing Then
                ChangeSelection(GridRangeInfo.Cells(mAnchor.Top, mAnchor.Left, lRow, lCol), GridSelectionReason.MouseDown, True)
            Else
                mAnchor = lCell
                ChangeSelection(lCell, GridSelectionReason.MouseDown, (ModifierKeys And Keys.Control) <> Keys.Control)
            End If
            SetCurrentCell(lRow, lCol, True)
        End Sub

        ''' <summary>The cell double-click comes with the double-click itself (after the second press), so that an
        ''' editor it opens does not take the press's release away from the grid.</summary>
        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim lRow, lCol As Integer
            If (e.Button And SelectCellsMouseButtonsMask) <> 0 AndAlso PointToRowCol(e.Location, lRow, lCol) Then OnCellDoubleClick(New GridCellClickEventArgs(lRow, lCol, e))
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            Dim lArgs As New CancelMouseEventArgs(e)
            OnGridControlMouseUp(lArgs)
            If lArgs.Cancel OrElse e.Button <> MouseButtons.Left OrElse Not mWasCurrent Then Return
            BeginEditing()
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim lRow, lCol As Integer
            If Not PointToRowCol(e.Location, lRow, lCol) Then
                mToolTip.SetToolTip(Me, Nothing)
                Return
            End If
            Dim lCursor As New GridCellCursorEventArgs(lRow, lCol, Cursors.Default)
            RaiseEvent CellCursor(Me, lCursor)
            Dim lKey As Long = KeyOf(lRow, lCol)
            If lKey <> mTipCell Then
                mTipCell = lKey
                Dim lStyle As GridStyleInfo = Nothing
                mCells.TryGetValue(lKey, lStyle)
                mToolTip.SetToolTip(Me, If(lStyle Is Nothing, Nothing, lStyle.CellTipText))
            End If
        End Sub

        ''' <summary>Arrow keys move the current cell; F2 edits it; copy, cut and paste ask first.</summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Return
            Dim lRow As Integer = mCurrentCell.mRow
            Dim lCol As Integer = mCurrentCell.mCol
            Select Case e.KeyCode
                Case Keys.Left : lCol -= 1
                Case Keys.Right : lCol += 1
                Case Keys.Up : lRow -= 1
                Case Keys.Down : lRow += 1
                Case Keys.F2
                    BeginEditing()
                    Return
                ' Ctrl+C, Ctrl+X and Ctrl+V only raise the matching Can event and copy its Handled
                ' back; no data moves to or from the clipboard, which the library does when the
                ' event allows it.
                Case Keys.C, Keys.X, Keys.V
                    If e.Control Then
                        Dim lArgs As New GridCutPasteEventArgs()
                        If e.KeyCode = Keys.C Then RaiseEvent ClipboardCanCopy(Me, lArgs)
                        If e.KeyCode = Keys.X Then RaiseEvent ClipboardCanCut(Me, lArgs)
                        If e.KeyCode = Keys.V Then RaiseEvent ClipboardCanPaste(Me, lArgs)
                        e.Handled = lArgs.Handled
                    End If
                    Return
                Case Else
                    Return
            End Select
            If lRow < FirstRow() OrElse lCol < FirstCol() OrElse lRow > mRowCount OrElse lCol > mColCount Then Return
            e.Handled = True
            If SetCurrentCell(lRow, lCol, True) Then
                Dim lCell As GridRangeInfo = GridRangeInfo.Cell(lRow, lCol)
                If e.Shift AndAlso mAnchor IsNot Nothing Then
                    ChangeSelection(GridRangeInfo.Cells(mAnchor.Top, mAnchor.Left, lRow, lCol), GridSelectionReason.ArrowKey, True)
                Else
                    mAnchor = lCell
                    ChangeSelection(lCell, GridSelectionReason.ArrowKey, True)
                End If
            End If
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function
#End Region

#Region "Editing"
        Friend ReadOnly Property IsEditing() As Boolean
            Get
                Return mEditor IsNot Nothing AndAlso mEditor.Visible
            End Get
        End Property

        ''' <summary>
        ''' This and OnCurrentCellEditingComplete are empty here and raise no events; the library
        ''' raises CurrentCellStartEditing and CurrentCellEditingComplete from them.
        ''' </summary>
        Protected Overridable Sub OnCurrentCellStartEditing(ByVal e As CancelEventArgs)
        End Sub

        Protected Overridable Sub OnCurrentCellEditingComplete(ByVal e As EventArgs)
        End Sub

        Protected Overridable Sub OnCurrentCellControlLostFocus(ByVal e As ControlEventArgs)
        End Sub

        Protected Overridable Sub OnCurrentCellControlKeyMessage(ByVal e As GridCurrentCellControlKeyMessageEventArgs)
        End Sub

        ''' <summary>Opens a text box on the current cell unless the grid, the cell or OnCurrentCellStartEditing refuses.</summary>
        Private Sub BeginEditing()
            Dim lRow As Integer = mCurrentCell.mRow
            Dim lCol As Integer = mCurrentCell.mCol
            If [ReadOnly] OrElse lRow < 0 OrElse lCol < 0 OrElse IsEditing Then Return
            Dim lStyle As GridStyleInfo = Item(lRow, lCol)
            ' Only a cell whose CellType is "TextBox" gets an editor; the library also has editors
            ' for its other cell types, such as check boxes and combo boxes.
            If lStyle.ReadOnly OrElse lStyle.CellType <> "TextBox" Then Return
            Dim lArgs As New CancelEventArgs()
            OnCurrentCellStartEditing(lArgs)
            If lArgs.Cancel Then Return
            If mEditor Is Nothing Then
                mEditor = New TextBox()
                mEditor.BorderStyle = BorderStyle.None
                mEditor.Visible = False
                Controls.Add(mEditor)
                AddHandler mEditor.KeyDown, AddressOf EditorKeyDownHandler
                AddHandler mEditor.LostFocus, AddressOf EditorLostFocusHandler
            End If
            Dim lBounds As Rectangle = RangeInfoToRectangle(GridRangeInfo.Cell(lRow, lCol))
            lBounds.Inflate(-2, -2)
            mEditor.Bounds = lBounds
            mEditor.Font = lStyle.DrawingFont()
            mEditor.Text = lStyle.Text
            mEditor.Visible = True
            mEditor.Focus()
            mEditor.SelectAll()
        End Sub

        Private Sub EndEditing(ByVal iSave As Boolean)
            If Not IsEditing Then Return
            mEditor.Visible = False
            If iSave Then
                Item(mCurrentCell.mRow, mCurrentCell.mCol).Text = mEditor.Text
                OnCurrentCellEditingComplete(EventArgs.Empty)
            End If
            Focus()
        End Sub

        Private Sub EditorKeyDownHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                EndEditing(True)
            ElseIf e.KeyCode = Keys.Escape Then
                e.Handled = True
                EndEditing(False)
            Else
                OnCurrentCellControlKeyMessage(New GridCurrentCellControlKeyMessageEventArgs(e.KeyData))
            End If
        End Sub

        Private Sub EditorLostFocusHandler(ByVal sender As Object, ByVal e As EventArgs)
            OnCurrentCellControlLostFocus(New ControlEventArgs(mEditor))
            EndEditing(True)
        End Sub
#End Region

#Region "Painting"
        ''' <summary>
        ''' The drawing hooks raise no DrawCell, DrawCellDisplayText or DrawCurrentCellBorder events
        ''' here, as the library does; only an override sees them.
        ''' </summary>
        Protected Overridable Sub OnDrawCell(ByVal e As GridDrawCellEventArgs)
        End Sub

        Protected Overridable Sub OnDrawCellDisplayText(ByVal e As GridDrawCellDisplayTextEventArgs)
        End Sub

        Protected Overridable Sub OnDrawCurrentCellBorder(ByVal e As GridDrawCurrentCellBorderEventArgs)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim lOffset As Point = AutoScrollPosition
            Dim lTop As Integer = lOffset.Y
            For lRow As Integer = FirstRow() To mRowCount
                Dim lHeight As Integer = RowHeight(lRow)
                If lHeight > 0 AndAlso lTop + lHeight >= 0 AndAlso lTop <= ClientSize.Height Then
                    Dim lLeft As Integer = lOffset.X
                    For lCol As Integer = FirstCol() To mColCount
                        Dim lWidth As Integer = ColWidth(lCol)
                        If lWidth > 0 AndAlso lLeft + lWidth >= 0 AndAlso lLeft <= ClientSize.Width Then
                            PaintCell(e.Graphics, lRow, lCol, New Rectangle(lLeft, lTop, lWidth, lHeight))
                        End If
                        lLeft += lWidth
                    Next
                End If
                lTop += lHeight
            Next
            If mCurrentCell.mRow >= 0 AndAlso mCurrentCell.mCol >= 0 AndAlso Focused Then
                Dim lBounds As Rectangle = RangeInfoToRectangle(mCurrentCell.RangeInfo)
                Dim lArgs As New GridDrawCurrentCellBorderEventArgs(e.Graphics, lBounds)
                OnDrawCurrentCellBorder(lArgs)
                If Not lArgs.Cancel Then
                    lBounds.Width -= 1
                    lBounds.Height -= 1
                    Using lPen As New Pen(SystemColors.WindowText, 2)
                        e.Graphics.DrawRectangle(lPen, lBounds)
                    End Using
                End If
            End If
        End Sub

        Private Sub PaintCell(ByVal iGraphics As Graphics, ByVal iRow As Integer, ByVal iCol As Integer, ByVal iBounds As Rectangle)
            Dim lStyle As GridStyleInfo = Item(iRow, iCol)
            Dim lArgs As New GridDrawCellEventArgs(iGraphics, iBounds, iRow, iCol, lStyle)
            OnDrawCell(lArgs)
            If lArgs.Cancel Then Return
            Using lBack As New SolidBrush(lStyle.BackColor)
                iGraphics.FillRectangle(lBack, iBounds)
            End Using
            If mSelections.Ranges.AnyRangeIntersects(GridRangeInfo.Cell(iRow, iCol)) Then
                Using lSelection As New SolidBrush(AlphaBlendSelectionColor)
                    iGraphics.FillRectangle(lSelection, iBounds)
                End Using
            End If
            Dim lTextRect As Rectangle = iBounds
            lTextRect.Inflate(-2, -1)
            Dim lImages As ImageList = lStyle.ImageList
            If lImages IsNot Nothing AndAlso lStyle.ImageIndex >= 0 AndAlso lStyle.ImageIndex < lImages.Images.Count Then
                Dim lImage As Image = lImages.Images(lStyle.ImageIndex)
                iGraphics.DrawImage(lImage, lTextRect.X, lTextRect.Y + (lTextRect.Height - lImage.Height) \ 2)
                lTextRect.X += lImage.Width + 2
                lTextRect.Width -= lImage.Width + 2
            End If
            Dim lText As String = lStyle.Text
            Dim lTextArgs As New GridDrawCellDisplayTextEventArgs(iGraphics, lText, lTextRect, lStyle)
            ' Only a cell with display text raises DrawCellDisplayText.
            If lText <> "" Then OnDrawCellDisplayText(lTextArgs)
            If Not lTextArgs.Cancel AndAlso lText <> "" Then
                Using lFormat As New StringFormat()
                    lFormat.Trimming = lStyle.Trimming
                    If Not lStyle.WrapText Then lFormat.FormatFlags = StringFormatFlags.NoWrap
                    lFormat.Alignment = CType(CInt(lStyle.HorizontalAlignment), StringAlignment)
                    lFormat.LineAlignment = CType(CInt(lStyle.VerticalAlignment), StringAlignment)
                    Using lBrush As New SolidBrush(ForeColor)
                        iGraphics.DrawString(lText, lStyle.DrawingFont(), lBrush, lTextRect, lFormat)
                    End Using
                End Using
            End If
            DrawBorder(iGraphics, lStyle.Border(0), iBounds.Left, iBounds.Top, iBounds.Left, iBounds.Bottom - 1)
            DrawBorder(iGraphics, lStyle.Border(1), iBounds.Left, iBounds.Top, iBounds.Right - 1, iBounds.Top)
            Dim lRight As GridBorder = lStyle.Border(2)
            Dim lBottom As GridBorder = lStyle.Border(3)
            If lRight Is Nothing AndAlso DefaultGridBorderStyle <> GridBorderStyle.None Then lRight = New GridBorder(DefaultGridBorderStyle, SystemColors.ControlLight)
            If lBottom Is Nothing AndAlso DefaultGridBorderStyle <> GridBorderStyle.None Then lBottom = New GridBorder(DefaultGridBorderStyle, SystemColors.ControlLight)
            DrawBorder(iGraphics, lRight, iBounds.Right - 1, iBounds.Top, iBounds.Right - 1, iBounds.Bottom - 1)
            DrawBorder(iGraphics, lBottom, iBounds.Left, iBounds.Bottom - 1, iBounds.Right - 1, iBounds.Bottom - 1)
        End Sub

        Private Shared Sub DrawBorder(ByVal iGraphics As Graphics, ByVal iBorder As GridBorder, ByVal iX1 As Integer, ByVal iY1 As Integer, ByVal iX2 As Integer, ByVal iY2 As Integer)
            If iBorder Is Nothing OrElse iBorder.Style = GridBorderStyle.None Then Return
            Using lPen As New Pen(iBorder.Color)
                iGraphics.DrawLine(lPen, iX1, iY1, iX2, iY2)
            End Using
        End Sub

        Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
            If IsEditing Then EndEditing(True)
            MyBase.OnScroll(se)
            Invalidate()
        End Sub
#End Region
    End Class

End Namespace

' Mirrors one model object into a single Syncfusion grid cell and keeps that cell in step through
' the model's events. Create pools instances by a key built from the display context's area type
' and the instance id, so it returns an existing cell for the same key instead of a new one. Cells
' without a root collect children in Cells, and a cell that already has a root forwards Add to it,
' so children hang flat under the top cell, which holds the grid. Assigning ModelObject copies
' text, icon and key and hooks the model's redisplay, view-query and dispose events. Changes to
' Text or Name are pushed into the bound grid cell through UpdateCell.
Imports com.sap.bi.et.common.appl

Friend Class QDbViewCell
    Implements IQDView
    Implements IQDHasSourceObject
    Implements IQDHasDisplayText
    Implements IQDDebugSupport

#Region "Private vars"

    ''' <summary>
    ''' Pool key fixed at construction; the Key setter ignores writes, so it never changes
    ''' afterwards.
    ''' </summary>
    Private mKey As String
    ''' <summary>
    ''' Top cell whose Cells collection holds this one, or Nothing for a top cell; Grid and Parent
    ''' both resolve through it.
    ''' </summary>
    Private mRoot As QDbViewCell = Nothing
    ''' <summary>
    ''' Created lazily by the first Add on a top cell, so it stays Nothing on cells that never
    ''' receive children.
    ''' </summary>
    Private mCells As QDcView = Nothing
    ''' <summary>
    ''' Read by Grid only while mRoot is Nothing; Add copies the root's grid into each child.
    ''' </summary>
    Private mGrid As QDiGrid
    Private mModelObject As IQDDisplayable
    Private mDisplayContext As QDbDisplayContext
    Private mExpandOnNextRefresh As Boolean
    Private mFocusOnNextRefresh As Boolean
    Private mEditOnNextRefresh As Boolean
    ''' <summary>
    ''' When True, Redisplay does nothing.
    ''' </summary>
    Private mSuppressRefresh As Boolean

#Region "IQDHasDisplayText, IQDHasIconId"
    Private mText As String
    Private mName As String
    Private mReadOnly As Boolean
#End Region

#Region "IQDDisposable"
    Private mIsDisposed As Boolean
#End Region

    Private mMessage As QDbMessage

    Private mBold As Boolean
    Private mImageIndex As Integer

    ''' <summary>
    ''' Last grid style passed to UpdateCell; the argument-less UpdateCell and the text-edit methods
    ''' work on it.
    ''' </summary>
    Private mGridCell As Syncfusion.Windows.Forms.Grid.GridStyleInfo
    ''' <summary>
    ''' Row and column are held zero-based (model numbering); the Grid properties add or subtract
    ''' one on the same fields.
    ''' </summary>
    Private mRow As Integer
    Private mColumn As Integer

    Private mIsInactive As Boolean = False

#End Region

#Region "constructor/private"
    ''' <summary>
    ''' Registers the cell with QDbViewManager as soon as it exists; Dispose removes it again.
    ''' </summary>
    Private Sub Init(ByVal iKey As String)
        mKey = iKey
        mIsDisposed = False
        Call QDbViewManager.AddViewHandler(Me)
    End Sub

    Protected Sub New(ByVal iKey As String)
        MyBase.New()
        Call Init(iKey)
    End Sub
#End Region

#Region "Creator"
    ''' <summary>
    ''' For a debug view every call gets a fresh virtual key, so no cell is reused. Otherwise a
    ''' non-empty ViewKeyExtension is appended in parentheses, e.g. instance "A" with extension "x"
    ''' is pooled under the key built from "A(x)". The display context is set only on a newly made
    ''' cell, so a pooled cell keeps the context it was created with.
    ''' </summary>
    Public Shared Function Create(ByVal iDisplayContext As QDbDisplayContext, ByVal iInstanceId As String) As QDbViewCell
        Dim lInstanceID As String

        If iDisplayContext.AreaType = QDeAreaType.DebugView Then
            lInstanceID = QDgGlobal.NewVirtualKey
        Else
            If iDisplayContext.ViewKeyExtension = "" Then
                lInstanceID = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId)
            Else
                lInstanceID = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId + "(" + iDisplayContext.ViewKeyExtension + ")")
            End If
        End If

        Dim lCreateCell As IQDView = QDbViewManager.ViewPool(lInstanceID)
        If lCreateCell Is Nothing Then
            lCreateCell = New QDbViewCell(lInstanceID)
            lCreateCell.DisplayContext = iDisplayContext
            QDbViewManager.ViewPool.Add(lCreateCell, False)
        End If
        Return lCreateCell
    End Function

    ''' <summary>
    ''' Clears every subscriber of the three events by resetting their backing delegates; Dispose
    ''' calls it last so IsDisposing listeners are still notified.
    ''' </summary>
    Protected Sub RemoveEventHandlers()
        KeyChangedEvent = Nothing
        IsDisposingEvent = Nothing
        RedisplayNecessaryEvent = Nothing
    End Sub
#End Region

#Region "IQDCollectionEntry"
    Public Event KeyChanged(ByVal Sender As IQDCollectionEntry, ByVal e As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged
    Protected Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
        RaiseEvent KeyChanged(Me, iEventArgs)
    End Sub

    Public Event IsDisposing(ByVal iSender As IQDCollectionEntry, ByVal e As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing
    Protected Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
        RaiseEvent IsDisposing(Me, iEventArgs)
    End Sub
#End Region

#Region "IQDView"
    Public Event RedisplayNecessary(ByVal Sender As IQDView, ByVal iChangeDetail As QDaChangeDetailEventArgs) Implements IQDView.RedisplayNecessary

    Public Sub OnRedisplayNecessary(ByVal iChangeDetail As QDaChangeDetailEventArgs) Implements IQDView.OnRedisplayNecessary
        RaiseEvent RedisplayNecessary(Me, iChangeDetail)
    End Sub

    ''' <summary>
    ''' Resolves the grid from mGrid or, failing that, from a QDbViewCell parent, then refreshes the
    ''' remembered cell only if the grid has more than one row and column and the cell's indices
    ''' still fall inside it. Example: with RowCount 5, a cell remembered at row index 7 is left
    ''' untouched.
    ''' </summary>
    Public Sub UpdateCell()

        Dim lGrid As QDiGrid = Nothing

        If mGrid Is Nothing Then
            If Me.Parent IsNot Nothing Then
                If TypeOf Me.Parent Is QDbViewCell Then
                    lGrid = CType(Parent, QDbViewCell).Grid
                End If
            End If
        Else
            lGrid = mGrid
        End If

        If lGrid IsNot Nothing AndAlso lGrid.RowCount > 1 AndAlso lGrid.ColCount > 1 Then
            If mGridCell IsNot Nothing AndAlso mGridCell.CellIdentity IsNot Nothing Then
                If lGrid.RowCount > mGridCell.CellIdentity.RowIndex AndAlso lGrid.ColCount > mGridCell.CellIdentity.ColIndex Then
                    UpdateCell(mGridCell)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the cell both ways: it is remembered here and its Tag points back to this view. With a
    ''' non-empty Name and a known grid, the shown text combines Name and Text according to the
    ''' grid's TechnicalNamePresentation; otherwise it is plain Text. The tooltip shows the message
    ''' text when a message is set, else the same display text.
    ''' </summary>
    Public Sub UpdateCell(ByVal iGridCell As Syncfusion.Windows.Forms.Grid.GridStyleInfo)
        If iGridCell Is Nothing Then Return

        mGridCell = iGridCell
        iGridCell.Tag = Me
        Dim lText As String = Text

        If Me.Name IsNot Nothing AndAlso Me.Name.Length > 0 AndAlso Grid IsNot Nothing Then
            lText = QDgGlobal.GetDisplayText(Me.Name, Me.Text, Grid.TechnicalNamePresentation)
        End If

        iGridCell.Text = lText

        iGridCell.Font.Bold = mBold
        iGridCell.ImageIndex = mImageIndex

        If Message Is Nothing Then
            iGridCell.CellTipText = lText
        Else
            iGridCell.CellTipText = Message.Text

        End If
    End Sub

    ''' <summary>
    ''' Only matters on a top cell, because Grid ignores mGrid once a root is set; children added
    ''' later copy it.
    ''' </summary>
    Public Sub SetGrid(ByVal iGrid As QDiGrid)
        mGrid = iGrid
    End Sub

    Public ReadOnly Property Cells() As QDcView
        Get
            Return mCells
        End Get
    End Property

    ''' <summary>
    ''' Recurses up through mRoot, so every cell reports the top cell's grid.
    ''' </summary>
    Public ReadOnly Property Grid() As QDiGrid
        Get
            If mRoot Is Nothing Then Return mGrid
            Return mRoot.Grid
        End Get
    End Property

    ''' <summary>
    ''' One-based view of mRow: RowModel 0 reads as RowGrid 1, and setting RowGrid to 3 stores 2.
    ''' </summary>
    Public Property RowGrid() As Integer
        Get
            Return mRow + 1
        End Get
        Set(ByVal Value As Integer)
            mRow = Value - 1
        End Set
    End Property
    Public Property ColumnGrid() As Integer
        Get
            Return mColumn + 1
        End Get
        Set(ByVal Value As Integer)
            mColumn = Value - 1
        End Set
    End Property
    Public Property RowModel() As Integer
        Get
            Return mRow
        End Get
        Set(ByVal Value As Integer)
            mRow = Value
        End Set
    End Property

    Public Property ColumnModel() As Integer
        Get
            Return mColumn
        End Get
        Set(ByVal Value As Integer)
            mColumn = Value
        End Set
    End Property

    Public Property SuppressRefresh() As Boolean
        Get
            Return mSuppressRefresh
        End Get
        Set(ByVal Value As Boolean)
            mSuppressRefresh = Value
        End Set
    End Property


    ''' <summary>
    ''' Re-raises the model's change as this view's event. When the parent is a root cell it is
    ''' raised there too, so listeners on the root hear about changes in any child.
    ''' </summary>
    Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, ByVal iChangeDetails As QDaChangeDetailEventArgs)
        Call OnRedisplayNecessary(iChangeDetails)
        If TypeOf Me.Parent Is QDbViewCellRoot Then
            CType(Parent, QDbViewCellRoot).OnRedisplayNecessary(iChangeDetails)
        End If
    End Sub

    ''' <summary>
    ''' Disposes only when the sender is the current model object, so an event from an earlier model
    ''' is ignored.
    ''' </summary>
    Private Sub IsDisposingHandler(ByVal iSender As IQDCollectionEntry, ByVal iE As QDaDisposeEventArgs)
        If iSender Is ModelObject Then
            Call Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Answers the model's request for its views by adding this cell to the list it supplies.
    ''' </summary>
    Private Sub ViewsGetHandler(ByVal iSender As Object, ByVal cViewList As QDcView)
        cViewList.Add(Me, True)
    End Sub

    ''' <summary>
    ''' Unregistering first keeps repeated calls from attaching the same handlers twice; a Nothing
    ''' model is accepted and simply leaves nothing attached.
    ''' </summary>
    Public Sub RegisterModelObjectEvents(ByVal iDisplayable As IQDDisplayable, Optional ByVal iWithDisposing As Boolean = True)

        Call UnregisterModelObjectEvents(iDisplayable, iWithDisposing)

        If iDisplayable IsNot Nothing Then
            AddHandler iDisplayable.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
            AddHandler iDisplayable.ViewsGet, AddressOf ViewsGetHandler

            If iWithDisposing = True Then
                AddHandler iDisplayable.IsDisposing, AddressOf IsDisposingHandler
            End If
        End If
    End Sub

    Public Sub UnregisterModelObjectEvents(ByVal iDisplayable As IQDDisplayable, Optional ByVal iWithDisposing As Boolean = True)

        If iDisplayable IsNot Nothing Then

            RemoveHandler iDisplayable.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
            RemoveHandler iDisplayable.ViewsGet, AddressOf ViewsGetHandler

            If iWithDisposing Then
                RemoveHandler iDisplayable.IsDisposing, AddressOf IsDisposingHandler
            End If

        End If
    End Sub

    ''' <summary>
    ''' Passes False so the dispose subscription survives while only the redisplay and view-query
    ''' handlers are removed.
    ''' </summary>
    Private Sub IQDView_RedisplayClearEvents(ByVal iDisplayable As IQDDisplayable) Implements IQDView.RedisplayClearEvents
        Call UnregisterModelObjectEvents(iDisplayable, False)
    End Sub

    ''' <summary>
    ''' Passes False so the dispose handler is not attached a second time, since it was never
    ''' removed by RedisplayClearEvents.
    ''' </summary>
    Private Sub RedisplayForwardEvents(ByVal iDisplayable As IQDDisplayable) Implements IQDView.RedisplayForwardEvents
        Call RegisterModelObjectEvents(iDisplayable, False)
    End Sub

    ''' <summary>
    ''' Without a model the result stays the Boolean default False; with one, only
    ''' QDeCommandAllowed.Yes gives True.
    ''' </summary>
    Public Function CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext) As Boolean Implements IQDView.CommandAllowed
        If Not ModelObject Is Nothing Then
            Dim lCommandAllowed As QDeCommandAllowed
            ModelObject.CommandAllowed(iCommand, iCommandContext, lCommandAllowed)

            CommandAllowed = (lCommandAllowed = QDeCommandAllowed.Yes)
        End If
    End Function

    ''' <summary>
    ''' Without a model the enum's default value is returned.
    ''' </summary>
    Public Overridable Function PopupMenu(ByVal iCommandContext As QDbCommandContext) As QDePopupMenu Implements IQDView.PopupMenu
        If Not ModelObject Is Nothing Then
            Dim lPopupmenu As QDePopupMenu
            ModelObject.ContextMenu(iCommandContext, lPopupmenu)
            PopupMenu = lPopupmenu
        End If
    End Function

    Public Sub PrepareUndo() Implements IQDView.PrepareUndo
        If TypeOf ModelObject Is IQDChangeable Then
            Call CType(ModelObject, IQDChangeable).PrepareUndo(Me)
        End If
    End Sub

#Region "Model related functions"
    Public Overridable Property ModelObject() As IQDDisplayable Implements IQDView.ModelObject, IQDHasSourceObject.SourceObject
        Get
            Return mModelObject
        End Get
        Set(ByVal Value As IQDDisplayable)

            Call ChangeModelObject(Value, True)

        End Set
    End Property

    ''' <summary>
    ''' Assigning the same object returns at once, so handlers are not re-registered and edited text
    ''' is not overwritten. All old handlers, including dispose, are removed before the swap. With
    ''' iInheritSettings the Text and Name setters each refresh the grid cell. Assigning Nothing
    ''' just detaches.
    ''' </summary>
    Public Sub ChangeModelObject(ByVal iModelObject As IQDDisplayable, ByVal iInheritSettings As Boolean) Implements IQDView.ChangeModelObject

        ' No model or same model
        If mModelObject Is iModelObject Then
            Exit Sub
        End If

        UnregisterModelObjectEvents(mModelObject)

        mModelObject = iModelObject

        If mModelObject IsNot Nothing Then
            If iInheritSettings Then
                IconId = iModelObject.IconId
                Text = iModelObject.Text
                Name = iModelObject.Key
            End If
            RegisterModelObjectEvents(ModelObject)

        End If
    End Sub
#End Region

#Region "IQDHasDisplayText"
    Public Overridable Property Text() As String Implements IQDHasDisplayText.Text, IQDView.Text
        Get
            Return mText
        End Get
        Set(ByVal Value As String)
            ' VB treats Nothing and "" as equal under <>, so the second clause is what lets ""
            ' replace a Nothing text and refresh the cell.
            If mText <> Value OrElse (mText Is Nothing AndAlso Value = "") Then
                mText = Value
                UpdateCell()
            End If
        End Set
    End Property

    Public Overridable Property Name() As String Implements IQDView.Name
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Because Nothing equals "" here, changing the name from Nothing to "" stores nothing
            ' and does not refresh.
            If mName <> Value Then
                mName = Value
                UpdateCell()
            End If
        End Set
    End Property
#End Region

#Region "IQDHasIconId"
    ''' <summary>
    ''' Setting the icon does not refresh the grid cell; the new index appears on the next
    ''' UpdateCell.
    ''' </summary>
    Property IconId() As Integer Implements IQDHasIconId.IconId
        Get
            Return mImageIndex
        End Get
        Set(ByVal Value As Integer)
            mImageIndex = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A cell's parent is its root. Previous always returns Nothing and Expanded always reads
    ''' False.
    ''' </summary>
    Private ReadOnly Property Parent() As IQDView Implements IQDView.Parent
        Get
            Return mRoot
        End Get
    End Property

    Private ReadOnly Property Previous() As IQDView Implements IQDView.Previous
        Get
            Return Nothing
        End Get
    End Property



    Property Expanded() As Boolean Implements IQDView.Expanded
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public Property ExpandOnNextRefresh() As Boolean Implements IQDView.ExpandOnNextRefresh
        Get
            Return mExpandOnNextRefresh
        End Get
        Set(ByVal Value As Boolean)
            mExpandOnNextRefresh = Value
        End Set
    End Property
    Public Property FocusOnNextRefresh() As Boolean Implements IQDView.FocusOnNextRefresh
        Get
            Return mFocusOnNextRefresh
        End Get
        Set(ByVal Value As Boolean)
            mFocusOnNextRefresh = Value
        End Set
    End Property
    Public Property EditOnNextRefresh() As Boolean Implements IQDView.EditOnNextRefresh
        Get
            Return mEditOnNextRefresh
        End Get
        Set(ByVal Value As Boolean)
            mEditOnNextRefresh = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting a message does not refresh the tooltip; UpdateCell reads it on its next run.
    ''' </summary>
    Property Message() As QDbMessage Implements IQDView.Message, IQDHasDisplayText.Message
        Get
            Return mMessage
        End Get
        Set(ByVal Value As QDbMessage)
            mMessage = Value
        End Set
    End Property

#Region "View properties"
    Property DisplayContext() As QDbDisplayContext Implements IQDView.DisplayContext
        Get
            Return mDisplayContext
        End Get
        Set(ByVal Value As QDbDisplayContext)
            mDisplayContext = Value
        End Set
    End Property


    Property Bold() As Boolean Implements IQDView.Bold
        Get
            Return mBold
        End Get
        Set(ByVal Value As Boolean)
            mBold = Value
        End Set
    End Property

    Public Property IsInactive() As Boolean Implements IQDView.IsInactive
        Get
            Return mIsInactive
        End Get
        Set(ByVal Value As Boolean)
            mIsInactive = Value
        End Set
    End Property

    Property [ReadOnly]() As Boolean Implements IQDView.ReadOnly
        Get
            Return mReadOnly
        End Get
        Set(ByVal Value As Boolean)
            mReadOnly = Value
        End Set
    End Property

    Public Property IsInClipboard() As Boolean Implements IQDView.IsInClipboard
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public ReadOnly Property IsDisposed() As Boolean Implements IQDView.IsDisposed
        Get
            Return mIsDisposed
        End Get
    End Property

    ''' <summary>
    ''' The control to redisplay is the resolved grid, so children report the root's grid.
    ''' </summary>
    Public ReadOnly Property RedisplayControl() As IQDViewControl Implements IQDView.RedisplayControl
        Get
            Return Grid
        End Get
    End Property

    ''' <summary>
    ''' Unless suppressed, asks the model to render itself into this view with the grid's display
    ''' context. For a QDbAreaCell model the whole cell range is cleared before and the grid
    ''' refreshed after. ModelObject and Grid must both be set.
    ''' </summary>
    Public Sub Redisplay() Implements IQDView.Redisplay

        If Not SuppressRefresh Then
            If TypeOf ModelObject Is QDbAreaCell Then
                Grid.ClearCells(Grid.GridCellsRange, True)
            End If
            ModelObject.ToDisplay(CType(Me, IQDView), Grid.DisplayContext)
            If TypeOf ModelObject Is QDbAreaCell Then
                Grid.RefreshGrid()
            End If
            Grid.Invalidate()
        End If
    End Sub

    Public Overridable Sub BeginInit() Implements IQDView.BeginInit
        'nothing to do
    End Sub

    Public Overridable Sub EndInit() Implements IQDView.EndInit
        'nothing to do
    End Sub

#End Region



    ''' <summary>
    ''' iView is converted to QDbViewCell. On a top cell the child gets this cell as root and the
    ''' current grid, and a view already contained is not added twice. On a child the call goes to
    ''' the root, so the hierarchy stays one level deep.
    ''' </summary>
    Public Overloads Sub Add(ByVal iView As IQDView, Optional ByVal iPosition As Integer = -1) Implements IQDView.Add
        Dim lNewView As QDbViewCell
        lNewView = iView

        If mRoot Is Nothing Then
            If mCells Is Nothing Then
                mCells = New QDcView(QDgGlobal.DisplayClassAndMethod)
            End If

            lNewView.mRoot = Me
            lNewView.mGrid = Grid

            If Not mCells.Contains(lNewView) Then
                Call mCells.Add(lNewView, False)
            End If
        Else
            Call mRoot.Add(iView)
        End If

    End Sub

    ''' <summary>
    ''' Gets the view from the model, possibly a pooled one, and attaches it. Assigning the model
    ''' then copies its text, icon and key, after which a non-empty iText and a non-negative iIconId
    ''' override them.
    ''' </summary>
    Public Overloads Function Add(ByVal iText As String, ByVal iIconId As Integer, ByVal iBold As Boolean, ByVal iExpanded As Boolean, ByVal iExpander As Boolean, ByVal iDisplayContext As QDbDisplayContext, ByVal iModelObject As IQDDisplayable, ByVal iSuppressRefresh As Boolean, _
        Optional ByVal iAlternateInstanceId As String = "", Optional ByVal iPosition As Integer = -1) As IQDView Implements IQDView.Add


        Dim l As QDbViewCell = iModelObject.ToDisplayViewGet(iDisplayContext, iAlternateInstanceId)

        Call Me.Add(l, -1)

        l.ModelObject = iModelObject

        If iText <> "" Then l.Text = iText
        If iIconId >= 0 Then l.IconId = iIconId

        l.Bold = iBold

        Add = l
    End Function

    ''' <summary>
    ''' Deps hands out this same list each time and clears it first, so every caller gets an empty
    ''' list and earlier results are emptied too.
    ''' </summary>
    Private ex As ArrayList
    Public Function Deps() As IList Implements IQDView.Deps
        If ex Is Nothing Then
            ex = New ArrayList
        End If
        ex.Clear()
        Deps = ex
    End Function

    ''' <summary>
    ''' Puts the raw Text, without the Name decoration, into the cell for editing.
    ''' </summary>
    Public Overridable Sub TextEditStart() Implements IQDView.TextEditStart
        If mGridCell IsNot Nothing Then
            mGridCell.Text = Text
        End If
    End Sub

    Public Overridable Sub TextEditEnd() Implements IQDView.TextEditEnd
        If mGridCell IsNot Nothing Then
            ' The explicit UpdateCell restores the decorated display even when the text is
            ' unchanged and the setter skips its own refresh.
            Text = mGridCell.Text
            UpdateCell()
        End If
    End Sub
#End Region

#Region "IQDDisposable"
    Public Overloads Sub Dispose() Implements IQDDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Listeners hear IsDisposing while the model is still attached. Then the cell leaves the view
    ''' manager, clearing ModelObject unhooks the model's handlers, and finally its own subscribers
    ''' are cleared. mIsDisposed is set in either case.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RaiseEvent IsDisposing(Me, QDaDisposeEventArgs.Empty)

            Call QDbViewManager.RemoveViewHandler(Me)

            ModelObject = Nothing
            Call Me.RemoveEventHandlers()
        End If
        mIsDisposed = True
    End Sub
#End Region

#Region "IQDCollectionEntry"
    Property Key() As String Implements IQDCollectionEntry.Key
        Get
            Return mKey
        End Get
        Set(ByVal value As String)

        End Set
    End Property

#End Region

#Region "IQDDebugSupport"
    Public ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
        Get
            Dim lSourceInfo As String
            Dim lDisplayContextInfo As String

            If ModelObject Is Nothing Then
                lSourceInfo = "No Sourceobject set"
            Else
                If TypeOf ModelObject Is QDbModelBase Then
                    lSourceInfo = CType(ModelObject, QDbModelBase)._Debug
                Else
                    lSourceInfo = ModelObject.GetType().Name
                End If
            End If

            If DisplayContext Is Nothing Then
                lDisplayContextInfo = "No context"
            Else
                lDisplayContextInfo = DisplayContext._Debug
            End If

            ' The order of the placeholders puts source info after the slash, e.g. "DO:
            ' Sales[k](ctx;(2,3)) / Model".
            _Debug = String.Format("DO: {0}[{1}]({3};({4},{5})) / {2}", Text, Key, lSourceInfo, lDisplayContextInfo, RowModel, ColumnModel)
        End Get
    End Property

    Public Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
        QDgDebug.DebugOutput(Me)
    End Sub

    Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
        QDgDebug.DebugOutput(Me, "")
    End Sub

    ''' <summary>
    ''' Writes this cell, then each child one indent deeper; only a top cell has children to list.
    ''' </summary>
    Public Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol
        cProtocol.IsHierarchy = True
        cProtocol.WriteLine(_Debug)
        If Not (Cells Is Nothing) Then
            For Each l As QDbViewCell In Cells
                cProtocol.Indent()
                l.DebugProtocol(cProtocol)
                cProtocol.Unindent()
            Next
        End If
    End Sub

    Public Sub DebugTree() Implements IQDDebugSupport.DebugTree
        Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "- not implemented yet", "")
    End Sub

    Public Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode
        Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "- not implemented yet", "")
    End Sub
#End Region

End Class

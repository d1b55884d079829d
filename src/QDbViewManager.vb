' Binds the main window's panes to display views built from a query or info provider, and batches
' redisplay requests that those views raise. Display installs freshly built view trees as pane
' roots, while Clear and LoadInfo forward to the same panes in a fixed order. Views subscribed
' through AddViewHandler queue themselves in msNeedRefresh when they raise RedisplayNecessary,
' unless RedisplayBlock is in effect. Redisplay later drains that queue, suspending initialization
' and layout of the affected controls and forms around the work. All state is Shared, so every
' window shares the same queue, block counter and view pool.
Imports com.sap.bi.et.common.appl

Friend Class QDbViewManager

    ''' <summary>
    ''' Views waiting for redisplay, drained from the front by Redisplay; a view appears at most
    ''' once.
    ''' </summary>
    Private Shared msNeedRefresh As New QDcView("QDbViewManager-NeedRefresh")
    ''' <summary>
    ''' Returned as-is by ViewPool; nothing else in this class reads or fills it.
    ''' </summary>
    Private Shared msViewPool As New QDcView("QDbViewManager-ViewPool")
    ''' <summary>
    ''' Nesting depth of RedisplayBlock calls; while it is above zero, redisplay requests are
    ''' dropped rather than deferred.
    ''' </summary>
    Private Shared msRedisplayBlockCount As Integer

    Public Shared Sub Clear(ByVal iWindow As QDfMain)
        iWindow.oInfoProvider.Clear()
        iWindow.oFilter.LeftTree.Clear()
        iWindow.oFilter.RightTree.Clear()
        iWindow.oQueryView.oAggregated.Clear()
        iWindow.oQueryView.oRows.Clear()
        iWindow.oQueryView.oColumns.Clear()
        iWindow.oExceptions.Clear()
        iWindow.oConditions.Clear()
        iWindow.oTabularView.Clear()

        ' Queued views belong to the content just cleared, so a later Redisplay must not redraw
        ' them.
        msNeedRefresh.Clear()
    End Sub

    Public Shared Sub LoadInfo(ByVal iWindow As QDfMain)
        iWindow.oInfoProvider.LoadInfo()
        iWindow.oFilter.LeftTree.LoadInfo()
        iWindow.oFilter.RightTree.LoadInfo()
        iWindow.oQueryView.oAggregated.LoadInfo()
        iWindow.oQueryView.oRows.LoadInfo()
        iWindow.oQueryView.oColumns.LoadInfo()
        iWindow.oExceptions.LoadInfo()
        iWindow.oConditions.LoadInfo()
        iWindow.oTabularView.LoadInfo()
    End Sub

    Public Shared Sub Display( _
                    ByVal iQuery As QDbQuery, _
                    ByVal iWindow As QDfMain)
        ' The filter is converted twice with different area types to feed the left and right
        ' trees, and both cell areas are cast to QDbViewCellRoot rather than QDbViewNode.
        Dim lView As IQDView = Nothing
        Dim lNode As QDbViewNode = Nothing
        Dim lContext As QDbDisplayContext = Nothing

        lView = iQuery.Filter.ToDisplay(QDeAreaType.FilterSpace)
        iWindow.oFilter.LeftTree.Root = CType(lView, QDbViewNode)

        lView = iQuery.Filter.ToDisplay(QDeAreaType.FilterState)
        iWindow.oFilter.RightTree.Root = CType(lView, QDbViewNode)

        lView = iQuery.Sheet.Aggregated.ToDisplay(QDeAreaType.Nil)
        iWindow.oQueryView.oAggregated.Root = CType(lView, QDbViewNode)

        lView = iQuery.Sheet.Rows.ToDisplay(QDeAreaType.Nil)
        iWindow.oQueryView.oRows.Root = CType(lView, QDbViewNode)

        lView = iQuery.Sheet.Columns.ToDisplay(QDeAreaType.Nil)
        iWindow.oQueryView.oColumns.Root = CType(lView, QDbViewNode)

        lView = iQuery.Sheet.Flat.ToDisplay(QDeAreaType.Nil)
        iWindow.oTabularView.Root = CType(lView, QDbViewNode)

        lView = iQuery.Exceptions.ToDisplay(QDeAreaType.Nil)
        iWindow.oExceptions.Root = CType(lView, QDbViewNode)
        lView = iQuery.Conditions.ToDisplay(QDeAreaType.Nil)
        iWindow.oConditions.Root = CType(lView, QDbViewNode)

        lView = iQuery.Sheet.Cells.ToDisplay(QDeAreaType.Nil)
        iWindow.oCell.Root = CType(lView, QDbViewCellRoot)

        ' CellsExternal has to be cast to QDbAreaCell before ToDisplay can be called on it.
        lView = CType(iQuery.Sheet.CellsExternal, QDbAreaCell).ToDisplay(QDeAreaType.Nil)
        iWindow.oCellExternal.Root = CType(lView, QDbViewCellRoot)

        ' The property selector gets a new root node in its own PropertySelector context, holding
        ' the view of the whole query.
        lContext = New QDbDisplayContext(QDeAreaType.PropertySelector)
        lNode = QDbViewNode.Create(lContext, "PropertySelector")
        lNode.Deps.Clear()
        lView = iQuery.ToDisplay(lContext)
        lNode.Add(lView, -1)
        iWindow.oPropertySelector.oTree.Root = lNode

        ' Requests raised while the trees were being built are discarded, because every pane now
        ' shows a fresh root.
        msNeedRefresh.Clear()
    End Sub

    Public Shared Sub Display( _
                ByVal iInfoProvider As QDbInfoProvider, _
                ByVal iWindow As QDfMain)
        Dim ldummy As IQDView
        ldummy = iInfoProvider.ToDisplay()
        iWindow.oInfoProvider.Root = CType(ldummy, QDbViewNode)
    End Sub


    ''' <summary>
    ''' A Nothing view is ignored; each subscribed view should later go through RemoveViewHandler.
    ''' </summary>
    Public Shared Sub AddViewHandler( _
            ByVal iView As IQDView)
        If Not iView Is Nothing Then
            AddHandler iView.RedisplayNecessary, AddressOf OnRedisplayNeeded
        End If
    End Sub

    Public Shared Sub RemoveViewHandler( _
            ByVal iView As IQDView)
        If Not iView Is Nothing Then
            RemoveHandler iView.RedisplayNecessary, AddressOf OnRedisplayNeeded
            ' Dropping the view from the queue keeps Redisplay from touching it once it is
            ' unsubscribed.
            If msNeedRefresh.Contains(iView) Then
                msNeedRefresh.Remove(iView)
            End If
        End If
    End Sub

    Public Shared Sub RedisplayBlock()
        msRedisplayBlockCount += 1
    End Sub
    ''' <summary>
    ''' An extra unblock is asserted and then clamped to zero; otherwise the count would stay
    ''' nonzero and silently drop every later request.
    ''' </summary>
    Public Shared Sub RedisplayUnblock()
        msRedisplayBlockCount -= 1
        Log.Trace.Assert( _
            msRedisplayBlockCount >= 0, _
            QDgGlobal.DisplayClassAndMethod() & _
            "- Too many RegisterUnblock calls!")

        If msRedisplayBlockCount < 0 Then
            msRedisplayBlockCount = 0
        End If
    End Sub

    Private Shared Sub OnRedisplayNeeded( _
            ByVal iSource As Object, _
            ByVal iChangeDetails As QDaChangeDetailEventArgs)
        ' Requests are ignored while blocked or when the view has no RedisplayControl. The change
        ' details are merged into the view's display context, which other views may share.
        If msRedisplayBlockCount = 0 Then
            Dim lView As IQDView = CType(iSource, IQDView)
            Dim lContext As QDbDisplayContext = lView.DisplayContext

            If Not lView.RedisplayControl Is Nothing Then
                lContext.RedisplayDetails = lContext.RedisplayDetails.Merge(iChangeDetails)

                If msNeedRefresh.Contains(lView) Then
                    ' A view that is already queued is moved to the last position, so it is
                    ' redrawn after the others: a queue of A, B, C becomes A, C, B when B signals
                    ' again.
                    msNeedRefresh.IndexOf(lView) = msNeedRefresh.Count - 1
                Else
                    msNeedRefresh.Add(lView, True)
                End If
            End If
        End If
    End Sub
    Public Shared Sub Redisplay(Optional ByVal iKeepSelectedViews As Boolean = False)
        Dim lView As IQDView
        Dim lDisplayControl As IQDViewControl
        Dim lSelViews As ArrayList = Nothing
        Dim lDisplayControlWithSelViews As IQDViewControl = Nothing
        Dim lCurrentDisplayContexts As New Hashtable(msNeedRefresh.Count)
        Dim lDisplayContextHashCode As Integer = 0

        If msNeedRefresh.Count > 0 Then
            Dim lRefreshControls As New ArrayList(msNeedRefresh.Count)

            QDdEventDispatcher.SuppressDispath()

            ' The first pass works on a snapshot and collects each distinct control of the queued
            ' views, skipping disposed views and views whose model is the query itself.
            For Each lView In msNeedRefresh.ToArray()
                If Not lView.IsDisposed Then
                    If Not TypeOf lView.ModelObject Is QDbQuery Then
                        lDisplayControl = lView.RedisplayControl
                        If Not lDisplayControl Is Nothing Then
                            If Not lRefreshControls.Contains(lDisplayControl) Then
                                lRefreshControls.Add(lDisplayControl)
                            End If
                        End If
                    End If
                End If
            Next lView

            ' optimize refresh: disable drawing of all refreshControls
            Dim lRefreshForms As New ArrayList(lRefreshControls.Count)
            Dim lSkipEndInit As New ArrayList()
            For Each lDisplayControl In lRefreshControls
                ' If several focused header trees qualify, the last one's selection is the one
                ' saved and later restored.
                If iKeepSelectedViews AndAlso TypeOf lDisplayControl Is QDuHeaderTree AndAlso lDisplayControl.Focused Then
                    lDisplayControlWithSelViews = lDisplayControl
                    lSelViews = New ArrayList(lDisplayControl.SelectedViews)
                End If
                If TypeOf lDisplayControl Is QDiGrid Then
                    Dim lGrid As QDiGrid = CType(lDisplayControl, QDiGrid)
                    ' A grid that is already initializing is recorded in lSkipEndInit instead, so
                    ' this method does not end an initialization it did not begin.
                    If Not lGrid.Initializing Then
                        lGrid.BeginInit()
                    Else
                        lSkipEndInit.Add(lDisplayControl)
                    End If
                Else
                    lDisplayControl.BeginInit()
                End If
                ' Each control is cast to a Windows Forms Control; the same form can be added more
                ' than once, but every SuspendLayout is paired with a ResumeLayout below.
                Dim lForm As System.Windows.Forms.Form = CType(lDisplayControl, Windows.Forms.Control).FindForm()
                If Not lForm Is Nothing Then
                    lRefreshForms.Add(lForm)
                End If
            Next
            For Each lForm As System.Windows.Forms.Form In lRefreshForms
                lForm.SuspendLayout()
            Next

            ' The queue is read live, not from a snapshot, so any view queued while this loop runs
            ' is also redrawn in this pass.
            Do While msNeedRefresh.Count > 0
                lView = msNeedRefresh.Item(0)
                msNeedRefresh.RemoveAt(0)

                If Not lView.IsDisposed Then
                    lView.Redisplay()
                    ' Contexts are keyed by hash code, so a context shared by several views is
                    ' reset only once.
                    lDisplayContextHashCode = lView.DisplayContext.GetHashCode()
                    If Not lCurrentDisplayContexts.Contains(lDisplayContextHashCode) Then
                        lCurrentDisplayContexts.Add(lDisplayContextHashCode, lView.DisplayContext)
                    End If
                    If TypeOf lView.RedisplayControl Is QDuHeaderTree AndAlso CType(lView.RedisplayControl, QDuHeaderTree).Focused Then
                        lView.RedisplayControl.EnsureVisible(lView.RedisplayControl.SelectedViewNodes(False))
                    End If
                End If
            Loop

            'do not display cell modifications once again
            For Each lTempContext As QDbDisplayContext In lCurrentDisplayContexts.Values
                ' Resetting to TextOnly stops the merged change details from being applied again
                ' on the next redisplay.
                lTempContext.RedisplayDetails = QDaChangeDetailEventArgs.TextOnly
            Next lTempContext

            If iKeepSelectedViews AndAlso Not lDisplayControlWithSelViews Is Nothing Then
                lDisplayControlWithSelViews.SelectedViews = lSelViews
            End If

            ' EndInit is called in the same order as BeginInit, skipping grids whose
            ' initialization started elsewhere.
            For Each lDisplayControl In lRefreshControls
                If Not lSkipEndInit.Contains(lDisplayControl) Then
                    lDisplayControl.EndInit()
                End If
                ' optimize refresh: resume drawing of all edit controls
                If TypeOf lDisplayControl Is QDiEditControl Then
                    CType(lDisplayControl, QDiEditControl).RefreshControl()
                End If
            Next lDisplayControl

            For Each lForm As System.Windows.Forms.Form In lRefreshForms
                lForm.ResumeLayout()
            Next

            lRefreshControls.Clear()

            ' The model is notified while dispatch is still suppressed, and dispatch is re-enabled
            ' only afterwards.
            QDbModelBase.OnRedisplayFinished()
            QDdEventDispatcher.EnableDispatch()
        End If
    End Sub

    Public Shared Function ViewPool() As QDcView
        Return msViewPool
    End Function
    Public Shared Function ViewPoolKey( _
            ByVal iAreaType As QDeAreaType, _
            ByVal iInstanceId As String) As String

        ' CStr of the enum yields its numeric value, so area value 3 with id "x" gives "3=x".
        Return CStr(iAreaType) & "=" & iInstanceId
    End Function

    Public Shared Event UpdateHideSelection()

    ''' <summary>
    ''' Raises the Shared event, so every subscriber is notified whichever window triggered it.
    ''' </summary>
    Public Shared Sub OnUpdateHideSelection()
        RaiseEvent UpdateHideSelection()
    End Sub

End Class

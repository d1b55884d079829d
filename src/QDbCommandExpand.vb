' Expands the selected tree nodes, marks their models as expanded for the current area, and loads
' data for models that load on demand. ExecuteCommand uses the IsAsync property to choose a path.
' ExecuteSync walks every selected node view and loads data on the calling thread, while
' ExecuteAsync starts one worker thread for each load-on-demand node. Both loading paths end in
' GetValues, which records in pIsChanging whether new data arrived and then calls OutputData.
' OutputData moves to the tree view's UI thread before OutputInvoke refreshes command states and
' runs postprocessing. Undo runs a collapse command built from this one.
Option Strict On
Option Explicit On

Imports System.Threading
Imports QDbLog = com.sap.bi.et.common.appl.Log

Friend Class QDbCommandExpand
    Inherits QDbCommandBase

    ' ----------------------------------------------------------------------------
    ' functions
    ' ----------------------------------------------------------------------------

    Private mExecuteSyncOnly As Boolean = False
    Private mViewNode As QDbViewNode
    ''' <summary>
    ''' Holds the loader thread started most recently. ExecuteAsync overwrites it for each
    ''' load-on-demand node, and nothing in this class joins it.
    ''' </summary>
    Private mGetDataThread As Thread
    Private mOutputDataThread As Thread

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("Expand", QDgConstants.IconId.Expand, "015", "Expand")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        ' Asynchronous is only the starting flag. The IsAsync property narrows it to views whose
        ' model allows loading on demand.
        Me.pIsAsync = True
        Me.pIsUndoable = False
        Me.pIsChanging = False

        ' The command will select all descendants which are 1) InfoObjects which are
        ' used and can be expanded and 2) folders as descendants of the
        ' used/unused area nodes.
        Me.pMultiselectType = QDeMultiselect.Multiselect
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub


    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Function ExecuteCommand() As Boolean
        ' This reads the overridable IsAsync property, not the pIsAsync field, so the
        ' load-on-demand check in that property takes part in the choice.
        If Me.IsAsync Then
            Return Me.ExecuteAsync
        End If

        Return Me.ExecuteSync
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Function ExecuteSync() As Boolean
        Dim lViewNode As QDbViewNode

        If Me.ViewsCount > 0 Then
            For Each lView As IQDView In Me.Views
                ' Only node views can be expanded; other selected views are skipped.
                If Not TypeOf lView Is QDbViewNode Then Continue For
                lViewNode = DirectCast(lView, QDbViewNode)
                ' The view is set to expanded before the tree refresh below, so the refresh sees
                ' the node as open.
                lViewNode.Expanded = True

                If lViewNode.ModelObject IsNot Nothing Then
                    If Me.CurrentCommandContext IsNot Nothing Then
                        ' The model's Expanded flag is indexed by area type, and only the entry
                        ' for the command context's area is set.
                        lViewNode.ModelObject.Expanded(Me.CurrentCommandContext.AreaType) = True
                    Else
                        QDbLog.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "Me.CurrentCommandContext Is Nothing", "")
                    End If
                End If

                If lViewNode.Tree IsNot Nothing Then
                    lViewNode.Tree.InvokeRefresh()
                Else
                    QDbLog.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "lViewNode.Tree Is Nothing", "")
                End If

                If TypeOf lViewNode.ModelObject Is IQDLoadOnDemand Then
                    ' Values of this node's model are loaded on this thread, and OutputData updates
                    ' command states once per load-on-demand node. The update after the loop covers every
                    ' other case.
                    Me.GetValues(lViewNode.ModelObject)
                End If
            Next lView
        End If

        If Me.CurrentCommandManager IsNot Nothing Then
            ' Runs once after all nodes are handled, so every command state reflects the new
            ' expanded states even when no node loaded anything.
            Me.CurrentCommandManager.UpdateAllCommandStates(Me.CurrentCommandManager.CurrentCommandContext)
        Else
            QDbLog.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "Me.CurrentCommandManager  Is Nothing", "")
        End If
        Return True
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Function ExecuteAsync() As Boolean
        ' The primary view and its model are read here, but the loop walks Me.Views and reuses
        ' lViewNode as its loop variable, casting each view to QDbViewNode.
        Dim lViewNode As QDbViewNode = DirectCast(Me.View, QDbViewNode)
        Dim lModel As Object = lViewNode.ModelObject

        If Me.ViewsCount > 0 Then
            For Each lViewNode In Me.Views
                lViewNode.Expanded = True
                If lViewNode.ModelObject IsNot Nothing Then
                    lViewNode.ModelObject.Expanded(Me.CurrentCommandContext.AreaType) = True
                End If

                lViewNode.Tree.InvokeRefresh()

                If TypeOf lViewNode.ModelObject Is IQDLoadOnDemand Then
                    ' Each thread runs the parameterless GetValues, which loads the model of
                    ' Me.View rather than the model of the current loop node.
                    Me.mGetDataThread = New Thread(New ThreadStart(AddressOf Me.GetValues))
                    Me.mGetDataThread.Name = "GetValues"

                    Me.mGetDataThread.Start()
                    ' Sleep(0) gives up the rest of the current time slice, so the new thread gets
                    ' a chance to start before the loop moves on.
                    Thread.Sleep(0)
                End If
            Next lViewNode
        End If
        ' Returns at once without waiting for the loader threads. Command states are refreshed
        ' later, when each thread reaches OutputData.
        Return True
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub GetValues()
        ' This overload is the thread entry point, since ThreadStart takes no arguments. It
        ' forwards the model of the command's primary view.
        GetValues(Me.View.ModelObject)
    End Sub

    Protected Sub GetValues(ByVal iModelObject As Object)
        ' pIsChanging becomes True only on a first load. With Loaded False beforehand and
        ' GetValues(False) returning True, it is set to True. A model that was already loaded
        ' leaves it False even when GetValues returns True.
        Me.pIsChanging = False
        If TypeOf iModelObject Is IQDLoadOnDemand Then
            Dim lModel As IQDLoadOnDemand = DirectCast(iModelObject, IQDLoadOnDemand)
            Dim lLoadedBefore As Boolean = lModel.Loaded

            ' Only expanded?
            If lModel.GetValues(False) AndAlso lLoadedBefore = False Then
                Me.pIsChanging = True
            End If
        End If

        ' OutputData is called whether or not anything was loaded, so command states are refreshed
        ' after every load attempt.
        Me.OutputData()
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub OutputData()
        Dim lViewNode As QDbViewNode

        lViewNode = DirectCast(Me.View, QDbViewNode)
        If lViewNode IsNot Nothing Then
            ' From a worker thread, BeginInvoke queues OutputInvoke on the tree view's UI thread
            ' and returns without waiting. On the UI thread, OutputInvoke runs directly.
            If lViewNode.TreeView.InvokeRequired Then
                Dim lInvokeCommand As New QDgGlobal.DelegateForMethodCall(AddressOf Me.OutputInvoke)
                lViewNode.TreeView.BeginInvoke(lInvokeCommand)
            Else
                Me.OutputInvoke()
            End If
        End If
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub OutputInvoke()
        ' Command states are recomputed for the command manager's current context, and then the
        ' base class postprocessing runs.
        Me.CurrentCommandManager.UpdateAllCommandStates(Me.CurrentCommandManager.CurrentCommandContext)
        Me.CommandPostprocessing()
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Function Undo() As Boolean
        ' The collapse command is built from this command through the New(iCommand) constructor
        ' and is flagged IsUndo before it executes.
        Dim lCollapse As New QDbCommandCollapse(Me)

        lCollapse.IsUndo = True
        Return lCollapse.Execute
    End Function

    ' ----------------------------------------------------------------------------
    ' descriptions
    ' ----------------------------------------------------------------------------

    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Dim lViewNode As QDbViewNode = DirectCast(Me.View, QDbViewNode)

            Select Case iDescriptionType
                Case QDeDescriptionType.UndoRedoList
                    ' For several views the count is named: with text Expand and 3 views the
                    ' result is "Expand of 3 Nodes". For a single view with a parent, argument 2
                    ' is the node and argument 1 the parent, so node Key Figures under Columns
                    ' gives Expand of Key Figures for "Columns".
                    If Me.ViewsCount > 1 Then
                        Return String.Format("{0} of {1} Nodes", _
                          Me.Description(QDeDescriptionType.Text), Me.Views.Count)

                    ElseIf lViewNode Is Nothing OrElse lViewNode.Parent Is Nothing Then
                        ' With no node view or no parent node there is nothing to name, so the
                        ' plain text is returned.
                        Return MyBase.Description(QDeDescriptionType.Text)

                    Else
                        Return String.Format("{0} of {2} for ""{1}""", _
                          Me.Description(QDeDescriptionType.Text), lViewNode.Parent.Text, lViewNode.Text)
                    End If

                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lVisible As Boolean = False

        ' Only Enabled is set. The command is enabled when it is visible and at least one selected
        ' node view is collapsed, has children and belongs to a tree. The loop stops at the first
        ' such view.
        If Me.Visible AndAlso iCommandContext.HasViews Then
            For Each lView As IQDView In iCommandContext.Views
                If TypeOf lView Is QDbViewNode Then
                    Dim lViewNode As QDbViewNode = DirectCast(lView, QDbViewNode)

                    If Not lViewNode.Expanded AndAlso lViewNode.HasChildren AndAlso lViewNode.Tree IsNot Nothing Then
                        lVisible = True
                        Exit For
                    End If
                End If
            Next lView
        End If

        Me.Enabled = lVisible
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides ReadOnly Property IsAsync() As Boolean
        Get
            Dim lView As IQDView = Me.View
            Dim lIsAsync As Boolean

            If Not Me.mExecuteSyncOnly Then
                ' Get only for singleselection
                If lView IsNot Nothing AndAlso TypeOf lView.ModelObject Is IQDLoadOnDemand Then
                    Dim lModel As IQDLoadOnDemand = DirectCast(lView.ModelObject, IQDLoadOnDemand)

                    lIsAsync = lModel.IsAllowed
                Else
                    lIsAsync = False
                End If
            End If

            ' Both parts must hold. A model with IsAllowed True still runs synchronously when the
            ' base IsAsync is False.
            Return lIsAsync AndAlso MyBase.IsAsync()
        End Get
    End Property
End Class

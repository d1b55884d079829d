' Fully expands one tree node by loading its model's data and then rebuilding its child nodes from
' that model. A QDcValue model loads values and a QDbInfoProvider model loads structures. Any
' other model, or no model, only expands the node and then clears the busy display directly. On
' the asynchronous path, a loader thread and an output thread start together, and the output
' thread joins the loader before marshalling OutputInvoke onto the tree view's thread. On the
' synchronous path the same steps run one after another. OutputInvoke rebuilds the children and
' clears the busy display, so every path ends the busy display either there or directly.
Option Strict On
Option Explicit On

Imports System.Threading

Friend Class QDbCommandExpandAll
    Inherits QDbCommandBase

    ' ----------------------------------------------------------------------------
    ' functions
    ' ----------------------------------------------------------------------------

    Private mViewNode As QDbViewNode
    ''' <summary>
    ''' Loader thread. OutputData joins it, so it must be started before the output thread is.
    ''' </summary>
    Private mGetDataThread As Thread
    Private mOutputDataThread As Thread

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("ExpandAll", -1, "016", "Expand all")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        Me.pIsAsync = True
        Me.pIsUndoable = False
        Me.pIsChanging = False
        Me.pMultiselectType = QDeMultiselect.Simulate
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
        ' Reads the pIsAsync field rather than a property. Init sets the field to True and nothing
        ' shown resets it, so the asynchronous path is taken.
        If Me.pIsAsync Then
            Return Me.ExecuteAsync
        End If

        Return Me.ExecuteSync
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Function ExecuteSync() As Boolean
        Dim lViewNode As QDbViewNode = DirectCast(Me.View, QDbViewNode)
        Dim lModel As Object = lViewNode.ModelObject

        ' The node is expanded and the tree view repainted before loading starts, so the node
        ' shows as open while its data is fetched.
        lViewNode.Expanded = True
        If lViewNode.ModelObject IsNot Nothing Then
            lViewNode.ModelObject.Expanded(Me.CurrentCommandContext.AreaType) = True
        End If
        lViewNode.TreeView.Refresh()

        Dim lResult As Boolean = False

        ' Only QDcValue and QDbInfoProvider models are loaded. lResult records whether the rebuild
        ' in OutputInvoke will run.
        If lModel IsNot Nothing Then
            If TypeOf lModel Is QDcValue Then
                Me.GetValues()
                lResult = True

            ElseIf TypeOf lModel Is QDbInfoProvider Then
                Me.GetStructures()
                lResult = True
            End If

            If lResult Then
                Me.OutputInvoke()
            End If
        End If

        ' Without a rebuild OutputInvoke never runs, so the busy display it would have cleared is
        ' cleared here.
        If lResult = False Then
            Me.CurrentCommandManager.DisplayBusy(False, Me)
        End If
        Return True
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Function ExecuteAsync() As Boolean
        Dim lViewNode As QDbViewNode = DirectCast(Me.View, QDbViewNode)
        Dim lModel As Object = lViewNode.ModelObject

        lViewNode.Expanded = True
        If lViewNode.ModelObject IsNot Nothing Then
            lViewNode.ModelObject.Expanded(Me.CurrentCommandContext.AreaType) = True
        End If
        lViewNode.TreeView.Refresh()

        Dim lResult As Boolean = False

        If lModel IsNot Nothing Then
            If TypeOf lModel Is QDcValue Then
                Me.mGetDataThread = New Thread(New ThreadStart(AddressOf Me.GetValues))
                Me.mGetDataThread.Name = "GetValues"
                lResult = True

            ElseIf TypeOf lModel Is QDbInfoProvider Then
                Me.mGetDataThread = New Thread(New ThreadStart(AddressOf Me.GetStructures))
                Me.mGetDataThread.Name = "GetStructures"
                lResult = True
            End If

            ' Both threads are created before either starts, so mGetDataThread already refers to
            ' the right loader when OutputData joins it.
            If lResult Then
                Me.mOutputDataThread = New Thread(New ThreadStart(AddressOf Me.OutputData))
                Me.mOutputDataThread.Name = "OutputData"

                ' The loader starts first because OutputData joins it at once, and joining a
                ' thread that was never started throws ThreadStateException.
                Me.mGetDataThread.Start()
                Me.mOutputDataThread.Start()
            End If
        End If

        If lResult = False Then
            Me.CurrentCommandManager.DisplayBusy(False, Me)
        End If
        Return True
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub GetValues()
        ' Runs as the loader thread's entry point on the asynchronous path, so it reads the model
        ' through Me.View instead of taking an argument.
        Dim lModel As QDcValue = DirectCast(Me.View.ModelObject, QDcValue)
        lModel.GetValues(False)
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub GetStructures()
        Dim lModel As QDbInfoProvider = DirectCast(Me.View.ModelObject, QDbInfoProvider)
        lModel.GetStructures(False)
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub OutputData()
        Dim lViewNode As QDbViewNode
        Dim lInvokeCommand As QDgGlobal.DelegateForMethodCall

        ' Blocks the output thread until the load has returned, so the rebuild starts only after
        ' loading ends.
        Me.mGetDataThread.Join()

        lViewNode = DirectCast(Me.View, QDbViewNode)
        ' Unlike Expand, this uses Invoke, so the output thread waits until OutputInvoke has
        ' finished on the tree view's thread.
        If lViewNode.TreeView.InvokeRequired Then
            lInvokeCommand = New QDgGlobal.DelegateForMethodCall(AddressOf Me.OutputInvoke)
            lViewNode.TreeView.Invoke(lInvokeCommand)
        Else
            Me.OutputInvoke()
        End If
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Sub OutputInvoke()
        Dim lViewNode As QDbViewNode = DirectCast(Me.View, QDbViewNode)
        Dim lTree As QDuHeaderTree = lViewNode.Tree
        Dim lChildViewNode As QDbViewNode
        Dim lException As SystemException

        ' Pairs with EndInit below. Removing the old children, adding the new ones and InitNodes
        ' all happen inside one BeginInit/EndInit pair.
        lTree.BeginInit()
        ' clear after resynchronization
        Do While lViewNode.Nodes.Count > 0
            Try
                ' Always removes index 0 until the collection is empty. A SystemException from a
                ' removal is swallowed, and the loop checks the count again.
                lViewNode.Nodes.RemoveAt(0)
            Catch lException
            End Try
        Loop

        ' The children are built from the model into mViewNode, a node outside the tree, and
        ' added from there to the node being rebuilt.
        Me.mViewNode = QDbViewNode.CreateLoadInfo()
        ' ToDisplayDetail fills the detached node using the display context of the node being
        ' expanded.
        lViewNode.ModelObject.ToDisplayDetail(Me.mViewNode, lViewNode.DisplayContext)
        For Each lChildViewNode In Me.mViewNode.Nodes
            lViewNode.Nodes.Add(lChildViewNode)
        Next lChildViewNode

        lTree.InitNodes(lViewNode)
        lTree.EndInit()

        ' Clearing the busy display here ends it only after the rebuild, on both the synchronous
        ' and the asynchronous path.
        Me.CurrentCommandManager.DisplayBusy(False, Me)
    End Sub

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Function Undo() As Boolean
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
                    ' Same texts as in Expand: with text Expand all and 2 views the result is
                    ' "Expand all of 2 Nodes".
                    If Me.Views.Count > 1 Then
                        Return String.Format("{0} of {1} Nodes", _
                          Me.Description(QDeDescriptionType.Text), Me.Views.Count)

                    ElseIf lViewNode.Parent Is Nothing Then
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

        If Me.Visible AndAlso iCommandContext.HasViews Then
            For Each lView As IQDView In iCommandContext.Views
                If TypeOf lView Is QDbViewNode Then
                    Dim lViewNode As QDbViewNode = DirectCast(lView, QDbViewNode)

                    ' Same rule as in Expand, except that no tree membership is needed. The
                    ' command is enabled when it is visible and at least one selected node view is
                    ' collapsed and has children.
                    If Not lViewNode.Expanded AndAlso lViewNode.HasChildren Then
                        lVisible = True
                        Exit For
                    End If
                End If
            Next lView
        End If

        Me.Enabled = lVisible
    End Sub
End Class

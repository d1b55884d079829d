' Collapses every top-level node of the tree that holds the first selected view node, and its undo
' runs an expand-all command flagged as undo. UpdateVisibleState enables it only while it is
' visible and at least one selected view is an expanded QDbViewNode. For the undo/redo list,
' Description gives the node count when several views are selected, the parent and node text for a
' single child node, and the plain text for a root node. All other description types come from the
' base class.
Option Explicit On
Option Strict On


'-------------------------------------------------------------------------------
Friend Class QDbCommandCollapseAll
  Inherits QDbCommandBase


  '================================================================================
  '= Managed Data
  '================================================================================

  '================================================================================
  '= Private/Protected methods and properties
  '================================================================================


  '================================================================================
  '= Overridable Methods/Properties
  '================================================================================
  Protected Overrides Sub Init()
    ' Passes the name, icon id, text-pool key and fallback text on to the four-argument Init
    ' below.
    Init("CollapseAll", -1, "007", "Collapse all")
  End Sub

  Protected Overrides Sub Init(ByVal iName As String, _
                               ByVal iIconId As Integer, _
                               ByVal iTextKey As String, _
                               ByVal iDefaultText As String)
    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    ' Set after MyBase.Init so these values replace whatever the base Init assigned.
    pIsChanging = False
    pMultiselectType = QDeMultiselect.Multiselect
  End Sub

  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

  Protected Overrides Function ExecuteCommand() As Boolean

    Dim lViewNode As QDbViewNode

    If HasViews Then

      ' The first selected view must be a QDbViewNode, or the cast throws. Only that view's tree
      ' is walked, so selecting several nodes of one tree still collapses each top-level node
      ' once.
      lViewNode = CType(Views.Item(0), QDbViewNode)

      ' The loop reuses lViewNode as its iteration variable and calls CollapseAll on each
      ' top-level node of the tree.
      For Each lViewNode In lViewNode.Tree.Nodes
        lViewNode.CollapseAll()
      Next

    End If

    Return True

  End Function

  Public Overrides Function Undo() As Boolean
    ' Builds the expand-all command from this command through the copy constructor and marks it
    ' IsUndo. Undo succeeds exactly when that command's Execute returns True.
    Return (New QDbCommandExpandAll(CType(Me, QDbCommandBase)) With {.IsUndo = True}).Execute
  End Function

  '================================================================================
  '= Methods which can be customized
  '================================================================================
  Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
    Get

      Dim lText As String
      ' The cast runs for every description type, so View must be a QDbViewNode even when the base
      ' description is wanted.
      Dim lView As QDbViewNode = CType(View, QDbViewNode)

      Select Case iDescriptionType

        Case QDeDescriptionType.UndoRedoList
          'special redo list description to include complete path to node
          If Views.Count > 1 Then
            'multiselect -> use default description
            lText = String.Format("{0} of {1} Nodes", Description(QDeDescriptionType.Text), Views.Count)
          Else
            'single view operation
            If lView.Parent Is Nothing Then
              'special case for root nodes
              lText = Description(QDeDescriptionType.Text)
            Else
              ' Placeholder {2} is the node's own text and {1} is the parent's text, so node
              ' "Sales" under "Orders" gives Collapse all of Sales for "Orders".
              lText = String.Format("{0} of {2} for ""{1}""", Description(QDeDescriptionType.Text), lView.Parent.Text, lView.Text)
            End If
          End If

        Case Else
          'use default description
          lText = MyBase.Description(iDescriptionType)

      End Select

      Return lText

    End Get
  End Property

  Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

    Dim lIsNew As Boolean
    Dim lChildNode As IQDView

    lIsNew = False

    If Visible Then

      ' A hidden command, or a context with no views, leaves lIsNew False, so the command ends up
      ' disabled.
      If iCommandContext.HasViews Then
        For Each lChildNode In iCommandContext.Views
          'if one of the views is a viewnode -> enable
          If TypeOf lChildNode Is QDbViewNode AndAlso lChildNode.Expanded = True Then
            lIsNew = True
            Exit For
          End If
        Next

      End If

    End If

    Enabled = lIsNew

  End Sub

  '================================================================================
  '= Standard Implementation
  '================================================================================
End Class

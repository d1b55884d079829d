' Creates a new selection beside the selected element and marks it to open for editing.
' ExecuteCommand derives the parent and position from the first selected view's model type,
' requires edit access on the parent, and adds the selection there. When a formula token was
' selected in the formula editor, it also inserts the selection as a token into the edited
' formula. pNewContextModel is then set to the new selection.
Option Strict On
Option Explicit On

Friend Class QDbCommandNewSelection
    Inherits QDbCommandNewBase

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("NewSelection", -1, "105", "New selection...")
    End Sub


    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        Me.pIsContextDependent = True
        ' always execute this command, as it may have to change contexts
        Me.pContextChangedForce = True
        Me.pIsThreaded = False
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
        Dim lView As IQDView = Me.CurrentCommandContext.FirstView
        Dim lElement As QDbElement = Nothing
        Dim lParentElement As QDbElement = Nothing
        Dim lSelection As QDbSelection = Nothing
        Dim lIndex As Integer = -1
        Dim lFormula As QDbFormula = Nothing
        Dim lFormulaToken As QDbFormulaToken = Nothing
        'variable to hold insert token command
        Dim lInsertToken As QDbCommandInsertToken = DirectCast(Me.CurrentCommandManager.CommandGet("InsertToken"), QDbCommandInsertToken)

        If TypeOf lView.ModelObject Is QDbFormulaToken Then
            ' A token has no parent element of its own, so the formula open in the window's
            ' formula editor becomes the element.
            lFormula = (DirectCast(DirectCast(Me.CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula)).Formula
            lElement = lFormula
        Else
            lElement = DirectCast(lView.ModelObject, QDbElement)
        End If

        If TypeOf lElement Is QDbStructure Then
            lParentElement = lElement
            lSelection = New QDbStructureMemberSelection
            ' In a selected structure the selection becomes member 0, at the front.
            lIndex = 0

        ElseIf TypeOf lElement Is IQDStructureMember Then
            lParentElement = DirectCast(lElement, IQDStructureMember).ParentStructure
            lSelection = New QDbStructureMemberSelection
            ' Inserted right after the selected member: a member at index 4 gives index 5.
            lIndex = lParentElement.UsingIndexOf(lElement) + 1

        ElseIf TypeOf lElement Is QDbAreaCellExternal Then
            lParentElement = lElement
            ' An external cell leaves lIndex at -1, so the selection keeps the position UsingAdd
            ' gives it.
            lSelection = New QDbCellSelection

        ElseIf TypeOf lElement Is QDbAreaCell Then
            Dim lCell As QDbCellSelection = New QDbCellSelection

            ' The coordinates are taken from the cell view's row and column sources, so the view
            ' must be a QDbViewCellRoot, or the cast throws.
            lCell.Coordinate1 = DirectCast(lView, QDbViewCellRoot).RowSource
            lCell.Coordinate2 = DirectCast(lView, QDbViewCellRoot).ColumnSource
            lParentElement = lElement

            lCell.SwitchValueUpdate()
            lSelection = lCell
        End If

        ' A model of any other type sets no parent, and the command returns False without changes.
        If lParentElement Is Nothing Then
            Return False
        End If

        ' Without edit access the parent is left unchanged.
        If lParentElement.RequestAccessLevel(QDeAccess.Edit) = False Then
            Return False
        End If

        lParentElement.Expanded(QDeAreaType.Nil) = True
        lParentElement.UsingAdd(lSelection)
        If lIndex >= 0 Then
            ' The index is set only after UsingAdd, since the selection must already be in the
            ' parent's list.
            lParentElement.UsingIndexOf(lSelection) = lIndex
        End If
        ' The selection is marked to open for editing on the next refresh of the current area.
        lSelection.EditOnNextRefresh = Me.CurrentCommandContext.AreaType
        Me.pNewContextModel = lSelection

        If TypeOf lParentElement Is QDbStructure Then
            ' Member order is updated only when the parent is a structure.
            DirectCast(lParentElement, QDbStructure).UpdateUsingOrder()
        End If

        ' The token position comes from the new selection's EditPosition, and the returned token
        ' replaces the formula's CurrentToken.
        If TypeOf lView.ModelObject Is QDbFormulaToken Then
            'casting the view of the command execution to QDbFormulaToken
            lFormulaToken = DirectCast(lView.ModelObject, QDbFormulaToken)
            'calling insert command insert token and assigning to current token which is empty token
            lFormula.CurrentToken = lInsertToken.InsertToken(lFormulaToken, lFormula.EditPosition, lSelection)
            'after inserting token calling process empty tokens
            lFormula.ProcessEmptyTokens()
        End If

        ' Returns True once the selection is added, whether or not a token was inserted.
        Return True
    End Function
End Class

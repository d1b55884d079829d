' Creates a new formula beside the selected element and marks it to open for editing.
' ExecuteCommand picks the parent and position from the type of the first selected view's model,
' checks edit access, and adds the formula to the parent. When the selection was a formula token
' in the formula editor, it also inserts the new formula as a token into that outer formula.
' pNewContextModel is set to the new formula.
Option Strict On
Option Explicit On

Friend Class QDbCommandNewFormula
    Inherits QDbCommandNewBase

#Region "Variables"
#End Region

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("NewFormula", -1, "103", "New formula")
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
        Dim lFormula As QDbFormula = Nothing
        Dim lIndex As Integer = -1
        Dim lFormulaOuter As QDbFormula = Nothing
        Dim lFormulaToken As QDbFormulaToken = Nothing
        'variable to hold insert token command
        Dim lInsertToken As QDbCommandInsertToken = DirectCast(Me.CurrentCommandManager.CommandGet("InsertToken"), QDbCommandInsertToken)

        If TypeOf lView.ModelObject Is QDbFormulaToken Then
            ' For a token, the formula being edited in the window's formula editor is used as the
            ' element.
            lFormulaOuter = (DirectCast(DirectCast(Me.CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula)).Formula
            lElement = lFormulaOuter
        Else
            lElement = DirectCast(lView.ModelObject, QDbElement)
        End If

        If TypeOf lElement Is QDbStructure Then
            lParentElement = lElement
            lFormula = New QDbStructureMemberFormula(False)
            ' A selected structure gets the new member at index 0, its first position.
            lIndex = 0

        ElseIf TypeOf lElement Is IQDStructureMember Then
            lParentElement = DirectCast(lElement, IQDStructureMember).ParentStructure
            lFormula = New QDbStructureMemberFormula(False)
            ' After a member, the new formula goes right behind it: a member at index 2 gives
            ' index 3.
            lIndex = lParentElement.UsingIndexOf(lElement) + 1

        ElseIf TypeOf lElement Is QDbAreaCellExternal Then
            lParentElement = lElement
            ' lIndex stays -1 for external cells, so no position is set after UsingAdd.
            lFormula = New QDbCellFormula(False)

        ElseIf TypeOf lElement Is QDbAreaCell Then
            Dim lCell As QDbCellFormula = New QDbCellFormula(False)

            ' Row and column come from the cell view, so the view must be a QDbViewCellRoot here,
            ' or the cast throws.
            lCell.Coordinate1 = DirectCast(lView, QDbViewCellRoot).RowSource
            lCell.Coordinate2 = DirectCast(lView, QDbViewCellRoot).ColumnSource
            lParentElement = lElement

            lCell.SwitchValueUpdate()
            lFormula = lCell
        End If

        ' Any other model type leaves the parent unset, and the command adds nothing.
        If lParentElement Is Nothing Then
            Return False
        End If

        ' Nothing is added unless edit access on the parent is granted.
        If lParentElement.RequestAccessLevel(QDeAccess.Edit) = False Then
            Return False
        End If

        lParentElement.Expanded(QDeAreaType.Nil) = True
        lParentElement.UsingAdd(lFormula)
        If lIndex >= 0 Then
            ' The formula is added first and then moved, since the index is assigned on an element
            ' already in the parent's list.
            lParentElement.UsingIndexOf(lFormula) = lIndex
        End If
        ' The new formula is marked to open for editing on the next refresh of the current area.
        lFormula.EditOnNextRefresh = Me.CurrentCommandContext.AreaType
        Me.pNewContextModel = lFormula

        If TypeOf lParentElement Is QDbStructure Then
            ' Only structures get UpdateUsingOrder after the insertion.
            DirectCast(lParentElement, QDbStructure).UpdateUsingOrder()
        End If

        ' The insert position is read from the new formula's EditPosition, and the returned token
        ' becomes the outer formula's CurrentToken.
        If TypeOf lView.ModelObject Is QDbFormulaToken Then
            'casting the view of the command execution to QDbFormulaToken
            lFormulaToken = DirectCast(lView.ModelObject, QDbFormulaToken)
            'insert the token
            lFormulaOuter.CurrentToken = lInsertToken.InsertToken(lFormulaToken, lFormula.EditPosition, lFormula)
            'after inserting token calling process empty tokens
            lFormulaOuter.ProcessEmptyTokens()
        End If


        ' True means a formula was added, with or without the token insertion.
        Return True
    End Function

End Class

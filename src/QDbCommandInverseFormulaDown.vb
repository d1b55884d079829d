''' <summary>
''' Moves the selected inverse formulas one place down inside their group. ExecuteCommand reads the
''' value the group parent holds for the next formula and assigns it to the first selected formula.
''' It assigns that value plus one to the other selected formulas, then has the group parent
''' redisplay and marks it changed. The context overload of UpdateVisibleState enables the command
''' only in the formula-group area, only for an inverse formula, and only when no selected formula
''' is already last in its group.
''' </summary>
Class QDbCommandInverseFormulaDown
    Inherits QDbCommandBase

    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("InverseFormulaDown", QDgConstants.IconId.Down, "ZTL", "Inverse formula down")
    End Sub

    Protected Overloads Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' The moved formula stays selected, so the buttons are set again for its new place.
        pContextChangedForce = True
    End Sub

    '-------------------------------------------------------------------------------
    'Constructor.
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    '-------------------------------------------------------------------------------
    'Copy constructor.
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    '------------------------------------------------------------------------------
    'This function contains the actual operations performed by the command.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean
        Dim lPosition As Integer
        Dim lFormula As QDbFormula
        Dim lView As QDbViewNode
        Dim lElementAtAndNeedMasterChange As Boolean = False
        Dim lElementAt As Integer
        Dim lFormulaGroup As QDcElement
        Dim lFormulaInverseGroup As IQDFormulaInverse

        ' The result flag starts False and becomes True only when a move is made, and it is also
        ' the command's return value.
        lPosition = -1
        lElementAtAndNeedMasterChange = False
        If CurrentCommandContext.Views Is Nothing Then
            common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & " no views in commandcontext", "")
        Else
            lFormulaInverseGroup = Nothing
            lElementAt = -1
            If CurrentCommandContext.ViewsCount > 0 Then
                ' Only the first view decides the group and the position; the other selected views
                ' follow its move.
                lFormula = CType(CurrentCommandContext.FirstView.ModelObject, QDbFormula)
                lFormulaInverseGroup = CType(lFormula, IQDFormulaInverse).GroupParent
                lFormulaGroup = lFormulaInverseGroup.Group
                lPosition = lFormulaGroup.IndexOf(lFormula)
                ' The last formula (position Count - 1) and a formula not found in the group
                ' (position -1) are skipped. Example: in a group of 5, position 2 passes because 2
                ' < 4, but position 4 fails.
                If lPosition >= 0 AndAlso lPosition < lFormulaInverseGroup.Group.Count - 1 Then
                    ' The next formula's value is read before the selected formula is written, so
                    ' the value taken is the neighbour's original one.
                    lElementAt = lFormulaInverseGroup.Formula(CType(lFormulaGroup(lPosition + 1), IQDFormulaInverse))
                    lFormulaInverseGroup.Formula(CType(lFormula, IQDFormulaInverse)) = lElementAt
                    lFormula.FocusOnNextRefresh = QDeAreaType.FormulaGroup
                    lElementAtAndNeedMasterChange = True
                    For Each lView In CurrentCommandContext.Views
                        If lView IsNot CurrentCommandContext.FirstView Then
                            lFormula = CType(lView.ModelObject, QDbFormula)
                            ' The other selected formulas get one more than the value given to the
                            ' first. FocusOnNextRefresh keeps each of them tied to the
                            ' formula-group area for the coming redisplay.
                            lFormulaInverseGroup.Formula(CType(lFormula, IQDFormulaInverse)) = lElementAt + 1
                            lFormula.FocusOnNextRefresh = QDeAreaType.FormulaGroup
                        End If
                    Next

                    If lElementAtAndNeedMasterChange Then
                        ' The group parent is cast back to QDbFormula so it can be redrawn and
                        ' flagged as changed. A single AllChanged redisplay covers every formula
                        ' touched above.
                        lFormula = CType(lFormulaInverseGroup, QDbFormula)
                        lFormula.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
                        lFormula.Changed(False) = True
                    End If
                    'Begin of Note 1108936
                End If
            End If
        End If
        'End of Note 1108936
        Return lElementAtAndNeedMasterChange

    End Function

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lFormula As IQDFormulaInverse
        Dim lPosition As Integer = -1
        Dim lVisible As Boolean = False
        Dim lElements As QDcElement = Nothing
        Dim lViewNode As QDbViewNode

        ' The base state is computed first and then overwritten by the SetVisibility calls below.
        MyBase.UpdateVisibleState(iCommandContext)
        If iCommandContext.ViewsCount = 0 OrElse iCommandContext.AreaType <> QDeAreaType.FormulaGroup _
        OrElse Not TypeOf iCommandContext.FirstView.ModelObject Is IQDFormulaInverse Then
            ' The command stays visible but disabled when there is no selection, when the area is
            ' not the formula group, or when the model object is not an inverse formula.
            SetVisibility(True, False, False)
        Else
            If iCommandContext.ViewsCount > 0 Then
                lFormula = CType(iCommandContext.FirstView.ModelObject, IQDFormulaInverse)
                If lFormula.IsInverse Then
                    lElements = lFormula.GroupParent.Group
                    lVisible = True
                End If
            End If
            If lVisible Then
                For Each lViewNode In iCommandContext.Views
                    lFormula = CType(lViewNode.ModelObject, IQDFormulaInverse)
                    lPosition = lElements.IndexOf(CType(lFormula, QDbElement))
                    ' A count equal to position + 1 means the formula is last. Any one such
                    ' formula in the selection disables the command for the whole selection.
                    If lElements.Count = lPosition + 1 Then
                        lVisible = False
                    End If
                Next
            End If

            SetVisibility(True, lVisible, False)
        End If
    End Sub
End Class

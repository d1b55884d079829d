Option Strict Off
Option Explicit On

Imports System.Diagnostics.CodeAnalysis
Imports com.sap.bi.et.common.appl

''' <summary>
''' Summary of QDbCommandRemoveModelObject.
''' </summary>
Friend Class QDbCommandRemoveModelObject

    Inherits QDbCommandBase

    ''' <summary>
    ''' Filled by ToUndo snapshots taken before each change in ExecuteCommand.
    ''' </summary>
    Protected pUndoBuffer As QDbUndoRedoBuffer

    ''' <summary>
    ''' Handed to Undo together with pUndoBuffer. Redo reads only this buffer.
    ''' </summary>
    Protected pRedoBuffer As QDbUndoRedoBuffer

    Protected Overrides Sub Init()

        Init("RemoveModelObject", QDgConstants.IconId.Delete, "182", "Remove")

    End Sub

    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)

        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pMultiselectType = QDeMultiselect.Multiselect
        pIsContextDependent = True
        pContextChangedForce = True

    End Sub

    Sub New(ByVal iApplicationData As QDbApplicationData)

        MyBase.New(iApplicationData)

    End Sub

    Sub New(ByVal iCommand As QDbCommandBase)

        MyBase.New(iCommand)

    End Sub

    'Remove elements. In context filter space, the selected element may be one member, a drilldown and characteristic,
    'or both a drilldown and a key figure member. Based on them create a list of objects to remove. Since the member is
    'dependent, remove the tokens first. Since removing dependent characteristics will also remove dependent key figures,
    'only call the drilldown's Remove method once. Note that this method will also remove from the end of the drilldown
    'to zero.

    Protected Overrides Function ExecuteCommand() As Boolean

        Dim lIsDrilldown As Boolean
        Dim lForEnum As System.Collections.IEnumerator
        Dim lView As IQDView

        Dim lModelObject As QDbElement = Nothing

        Dim lWhereUsedInfo As QDcWhereUsedInfo = Nothing

        Dim lDeleteTokenCommand As QDbCommandDeleteToken = Nothing
        Dim lWhereUsedInitialized As Boolean = False
        Dim lWhereUsedStarted As Boolean = False
        Dim lRemoveWithoutWarning As Boolean = False
        Dim lDisplayWhereUsedInfoButtons As Boolean = False
        Dim lContextModel As IQDDisplayable = Nothing

        ' In formula editing the removal is delegated to the DeleteToken command. Its result is
        ' returned and nothing else here runs.
        If CurrentCommandContext.AreaType = QDeAreaType.FormulaEdit Then
            lDeleteTokenCommand = CType(CurrentCommandManager.CommandGet("DeleteToken", CurrentCommandContext), QDbCommandDeleteToken)
            CurrentCommandManager.DoExecuteCommandQueued(lDeleteTokenCommand)
            Return lDeleteTokenCommand.ExecutionResult()
        End If

        'First, check to see if any of the selected elements is a member. If so, set the
        'whereUsedInitialized flag. Otherwise, the delete command will check whether those
        'members are used somewhere before removing the dependent characteristic (drilldown), 
        'which is incorrect. 
        Try
            lForEnum = CurrentCommandContext.Views.GetEnumerator
            Do While lForEnum.MoveNext
                lView = CType(lForEnum.Current, IQDView)
                If TypeOf lView.ModelObject Is IQDStructureMember Then
                    lWhereUsedInitialized = True
                    Exit Do
                End If
            Loop
        Finally
            If TypeOf lForEnum Is IDisposable Then
                TryCast(lForEnum, IDisposable).Dispose()
            End If
        End Try

        'We need to sort the views so we will delete members (in formulas) before deleting the drilldown the member is used in.
        'To avoid sorting, we just re-order the view: If we encounter a view with a structure member as model object, we move it
        'to the beginning of the list, otherwise to the end. This assumes that each formula with a member will add a drilldown
        'and a structure member and that the structure members will be handled first. This has to be guaranteed by 
        'QDbArea.OnUsingCollectionChanged.
        Dim lViews As New ArrayList
        Try
            lForEnum = CurrentCommandContext.Views.GetEnumerator
            Do While lForEnum.MoveNext
                lView = CType(lForEnum.Current, IQDView)
                If TypeOf lView.ModelObject Is QDbStructureMemberFormula Then
                    ' Inserting at position 0 reverses the order of the formula members among
                    ' themselves, while other views keep their order. For example, A(formula), B,
                    ' C(formula) becomes C, A, B.
                    lViews.Insert(0, lView)
                Else
                    lViews.Add(lView)
                End If
            Loop
        Finally
            If TypeOf lForEnum Is IDisposable Then
                TryCast(lForEnum, IDisposable).Dispose()
            End If
        End Try

        Dim lParentComponent As QDbElement = Nothing
        Try
            lForEnum = lViews.GetEnumerator
            Do While lForEnum.MoveNext
                lView = CType(lForEnum.Current, IQDView)
                If TypeOf lView.ModelObject Is QDbRange Then

                    Dim lRange As QDbRange = CType(lView.ModelObject, QDbRange)
                    lModelObject = lRange.Selection
                    ' The selection is snapshotted before Delete changes it, so Undo can restore
                    ' it.
                    lModelObject.ToUndo(pUndoBuffer, Nothing)
                    lParentComponent = lRange.Selection
                    lRemoveWithoutWarning = lRange.Delete
                    ' In the filter space, a key-figure range also removes its selection flat.
                    ' lRemoveWithoutWarning keeps the result of Delete.
                    If TypeOf lRange.Characteristic Is QDmKeyfigure AndAlso CurrentCommandContext.AreaType = QDeAreaType.FilterSpace Then
                        lRange.Selection.Remove(New QDbDeleteInfo(QDeMode.Flat, QDeAreaType.FilterSpace), lWhereUsedInfo)
                    End If

                ElseIf TypeOf lView.ModelObject Is QDbSelectionLine Then

                    Dim lLine As QDbSelectionLine = CType(lView.ModelObject, QDbSelectionLine)
                    lModelObject = lLine.Selection
                    lModelObject.ToUndo(pUndoBuffer, Nothing)
                    lParentComponent = lLine.Selection
                    lRemoveWithoutWarning = lLine.Delete

                ElseIf TypeOf lView.ModelObject Is QDbElement Then

                    lModelObject = CType(lView.ModelObject, QDbElement)
                    ' Starts as True. Only the drilldown prompt, the query check or the access
                    ' check below can turn it off.
                    lRemoveWithoutWarning = True

                    lIsDrilldown = TypeOf lModelObject Is QDbDrilldown
                    If lIsDrilldown Then

                        If QDgGlobal.AreaChecks.AreaIsSheet(CurrentCommandContext.AreaType) OrElse _
                            CurrentCommandContext.AreaType = QDeAreaType.FilterState OrElse _
                            (QDgCapabilities.IsFilterWithSortInfo AndAlso CurrentCommandContext.AreaType = QDeAreaType.FilterSpace) Then

                            Dim lDrilldown As QDbDrilldown = CType(lModelObject, QDbDrilldown)
                            If Not lDrilldown.PropertyProvider Is Nothing Then
                                Dim lSelLinesCount As Integer
                                ' The line count comes from the space list in the filter space
                                ' with sort info, and from the state list otherwise. The prompt
                                ' appears only if that list is non-empty.
                                If QDgCapabilities.IsFilterWithSortInfo AndAlso CurrentCommandContext.AreaType = QDeAreaType.FilterSpace Then
                                    lSelLinesCount = lDrilldown.PropertyProvider.SelectionLinesSpace.Count
                                Else
                                    lSelLinesCount = lDrilldown.PropertyProvider.SelectionLinesState.Count
                                End If

                                If lSelLinesCount > 0 Then
                                    ' The default button is No, so pressing Enter keeps the
                                    ' characteristic.
                                    lRemoveWithoutWarning = (QDgGlobal.MessageBox(QDgGlobal.TextPool("ZVC", "The characteristic '&1' will also be removed from the according reusable filter. Continue with remove?", New String() {lDrilldown.Characteristic.Text.ValueResolvedPlain}), QDgGlobal.TextPool("182", "Remove", New String() {}), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2, MessageBoxOptions.DefaultDesktopOnly) = DialogResult.Yes)
                                End If
                            End If
                        End If
                    End If

                    If lRemoveWithoutWarning Then
                        ' A query itself is never removed by this command. Clearing the flag skips
                        ' every later step for it.
                        If TypeOf lModelObject Is QDbQuery Then
                            lParentComponent = Nothing
                            lRemoveWithoutWarning = False
                        Else
                            lParentComponent = lModelObject.ParentComponent
                        End If
                        If Not lParentComponent Is Nothing Then
                            ' Edit access on the parent is required; a refusal stops the removal.
                            ' Without a parent, there is no access check and no parent snapshot.
                            lRemoveWithoutWarning = lParentComponent.RequestAccessLevel(QDeAccess.Edit)
                        End If
                        ' new QDbQuery created, components, selections (restricted
                        ' key figures) or selection lines may be removed. This is handled
                        ' as change of query.
                        If lRemoveWithoutWarning AndAlso Not lParentComponent Is Nothing Then
                            ' The parent is snapshotted before Remove, so Undo can restore the
                            ' removed element.
                            lParentComponent.ToUndo(pUndoBuffer, Nothing)
                        End If
                        If lRemoveWithoutWarning Then
                            lRemoveWithoutWarning = lModelObject.Remove(New QDbDeleteInfo(QDeMode.FlatWithRoot, CurrentCommandContext.AreaType), lWhereUsedInfo)
                            ' for the removal this drilldown or characteristic is only left if the removal failed
                            If Not lRemoveWithoutWarning AndAlso Not lWhereUsedInfo Is Nothing Then
                                If Not lWhereUsedStarted Then
                                    QDbWhereUsedManager.InitWhereUsed(lWhereUsedInitialized)
                                End If
                                QDbWhereUsedManager.AddDeleteInfo(lModelObject, lWhereUsedInfo)
                                lDisplayWhereUsedInfoButtons = (lWhereUsedInfo.Count > 0)
                                ' The same info object is reused for the next view, so it is
                                ' cleared once its content is registered.
                                lWhereUsedInfo.Clear()
                            End If
                        End If
                    End If
                End If
                'independent of the view, also the lModelObject (drilldown for a member) which was referred in a
                'removed cell must be removed from the using list ...
                If lRemoveWithoutWarning AndAlso Not lModelObject Is Nothing Then
                    lModelObject.UsingRefresh()
                    ' The clipboard no longer holds a view whose element was removed.
                    If Not CurrentClipboard Is Nothing Then
                        If CurrentClipboard.Contains(lView) Then
                            CurrentClipboard.Views.Remove(lView)
                        End If
                    End If
                End If
                If lRemoveWithoutWarning AndAlso Not lParentComponent Is Nothing Then
                    'and prepare for refresh at query level dependend from the last cell removed.
                    lParentComponent.Changed(False) = True
                    lParentComponent.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
                End If
            Loop
        Finally
            If TypeOf lForEnum Is IDisposable Then
                TryCast(lForEnum, IDisposable).Dispose()
            End If
        End Try

        If lDisplayWhereUsedInfoButtons Then
            ' Here the default button is Yes, unlike the removal prompt above.
            If QDgGlobal.MessageBox(QDgGlobal.TextPool("ZVO", "Removing this element is not possible, it is still in use! Do you want to see details?", New String() {}), QDgGlobal.TextPool("182", "Remove", New String() {}), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly) = DialogResult.Yes Then
                QDbWhereUsedManager.Display(MainWindow)
                CurrentCommandManager.DoViewCommand(QDeAreaType.WhereUsedInfo, QDeViewOpenMode.Open)
            End If
        End If
        ' The flag reflects only the last view processed, not all of them.
        If lRemoveWithoutWarning Then
            ' This is reached only after at least one view was processed, so lViews(0) exists. It
            ' is the first entry of the reordered list.
            lView = CType(lViews(0), IQDView)
            lContextModel = Nothing
            If TypeOf lView Is QDbViewCell OrElse TypeOf lView Is QDbViewCellRoot Then
                lContextModel = lView.ModelObject 'last of the selected items, because others have been deleted
            Else
                If Not lView.Previous Is Nothing Then
                    'For Restricted Key figures in filter, the first row is unchanged, so lContextModel = lView.ModelObject is old content,
                    'but new content is needed. Just go to the previous row or parent row.
                    ' QuerySet selections span 2 rows; only one is shown
                    lContextModel = lView.Previous.ModelObject
                End If
                If lContextModel Is Nothing AndAlso Not lView.Parent Is Nothing Then
                    lContextModel = lView.Parent.ModelObject
                End If
            End If
            If Not lContextModel Is Nothing Then
                ' The chosen model gets focus in the current area on the next refresh and is
                ' handed on as the new context model.
                lContextModel.FocusOnNextRefresh = CurrentCommandContext.AreaType
                pNewContextModel = lContextModel
            End If
        End If
        Return lRemoveWithoutWarning

    End Function

    Public Overrides Function Undo() As Boolean

        Return pUndoBuffer.RootElement.Undo(pUndoBuffer, pRedoBuffer)

    End Function

    Public Overrides Function Redo() As Boolean

        Return pRedoBuffer.RootElement.Redo(pRedoBuffer)

    End Function


    <SuppressMessage("Microsoft.Naming", "CA1726")> Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

        ' Without a view, lVisible stays False and the command is hidden.
        Dim lCommandView As IQDView = iCommandContext.FirstView
        Dim lVisible As Boolean
        Dim lModelObject As QDbElement
        Dim lElement As IQDDisplayable
        Dim lRestrictedKeyfigure As QDbRestrictedKeyfigure = Nothing
        Dim lFilterValueKeyFigure As Boolean = False
        Dim lAllowCommand As Boolean = True

        If Not lCommandView Is Nothing Then
            lElement = lCommandView.ModelObject
            ' A message view is judged by the element it refers to, but CommandAllowed is skipped
            ' for it.
            If TypeOf lElement Is QDbMessage Then
                lElement = CType(lElement, QDbMessage).ModelObject
                lAllowCommand = False
            End If
            If TypeOf lElement Is QDbElement Then
                lModelObject = CType(lElement, QDbElement)
                ' Hidden in InfoProvider areas. Variables are also hidden among formula operands.
                lVisible = Not QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType)
                If lVisible AndAlso TypeOf lModelObject Is QDbVariable Then
                    lVisible = (iCommandContext.AreaType <> QDeAreaType.FormulaOperands)
                End If
                If TypeOf lElement Is QDbRestrictedKeyfigure Then
                    lRestrictedKeyfigure = CType(lElement, QDbRestrictedKeyfigure)
                    If QDgGlobal.AreaChecks.AreaIsSelectionDetail(iCommandContext.AreaType) Then
                        ' In selection detail, removal is disabled for an initial restricted key
                        ' figure that has no space selection lines.
                        lFilterValueKeyFigure = CType(lRestrictedKeyfigure, QDbSelection).IsInitial AndAlso lRestrictedKeyfigure.SelectionLinesSpace.Count = 0
                    End If
                ElseIf TypeOf lElement Is QDbArea Then
                    lFilterValueKeyFigure = True
                End If
            ElseIf TypeOf lElement Is QDbModelBase Then
                ' A model object that is not an element offers removal only in selection detail or
                ' filter areas.
                lVisible = QDgGlobal.AreaChecks.AreaIsSelectionDetail(iCommandContext.AreaType) OrElse QDgGlobal.AreaChecks.AreaIsFilter(iCommandContext.AreaType)
            End If
        End If
        Visible = lVisible
        If lVisible Then
            If lAllowCommand Then
                CommandAllowed(iCommandContext)
            End If
            If lFilterValueKeyFigure Then
                ' Set after CommandAllowed, so this disable overrides whatever it decided.
                Enabled = False
            End If
        End If

    End Sub

End Class

''' <summary>
''' Keeps one process-wide where-used protocol as a tree in shared fields: a root holding an
''' internal-references node and, when enabled, an external-references node. AddDeleteInfo hangs
''' used elements, and the elements using them, under those nodes. ExternalReferencesGet fills a
''' list from the server's where-used data, and Display turns the root into a view on the main
''' window. The shared constructor builds the tree once before first use. Clear and InitWhereUsed
''' replace all nodes, so any node previously obtained from InternalReferences or ExternalReferences
''' then belongs to the discarded tree.
''' </summary>
Friend Class QDbWhereUsedManager
    Private Shared msProtocolRoot As QDbWhereUsedInfo
    Private Shared msInternalReferences As QDbWhereUsedInfo
    Private Shared msExternalReferences As QDbWhereUsedInfo
    ''' <summary>
    ''' The last flag is kept so that Clear rebuilds the tree with the same external-reference
    ''' setting.
    ''' </summary>
    Private Shared msWithExternalReferences As Boolean

    Shared Sub New()
        InitWhereUsed(True)
    End Sub

    Public Shared Sub InitWhereUsed(ByVal iWithExternalReferences As Boolean)
        msWithExternalReferences = iWithExternalReferences
        msProtocolRoot = New QDbWhereUsedInfo(QDeWhereUsedType.RootInternal)
        msInternalReferences = New QDbWhereUsedInfo(QDeWhereUsedType.RootInternal)
        msProtocolRoot.Add(msInternalReferences)
        ' The external node is always built, even when it is not attached, so AddDeleteInfo and
        ' ExternalReferences never see Nothing. It starts collapsed.
        msExternalReferences = New QDbWhereUsedInfo(QDeWhereUsedType.RootExternal)
        msExternalReferences.Expanded(QDeAreaType.WhereUsedInfo) = False
        ' Without external references, the node still collects entries but is not under the root,
        ' so Display does not show them.
        If iWithExternalReferences Then
            msProtocolRoot.Add(msExternalReferences)
        End If
    End Sub

    ''' <exclude/>
    Public Shared Sub Clear()
        InitWhereUsed(msWithExternalReferences)
    End Sub

    '----------------------------------------------------------------------------
    Public Shared Sub AddDeleteInfo(ByVal iUsed As QDbElement, ByVal iUsingList As QDcWhereUsedInfo)
        Dim vElement As QDbWhereUsedInfo
        Dim lInternalReference As QDbWhereUsedInfo = Nothing
        Dim lExternalReference As QDbWhereUsedInfo = Nothing

        ' A Nothing or empty list adds nothing. A used-node is created only when at least one
        ' using node of the matching type exists.
        If iUsingList IsNot Nothing Then
            'order elements by type
            For Each vElement In iUsingList
                If vElement.Type = QDeWhereUsedType.UsingNodeInternal Then
                    If lInternalReference Is Nothing Then
                        lInternalReference = New QDbWhereUsedInfo(QDeWhereUsedType.UsedNodeInternal, iUsed)
                        msInternalReferences.Add(lInternalReference)
                    End If
                ElseIf vElement.Type = QDeWhereUsedType.UsingNodeExternal Then
                    If lExternalReference Is Nothing Then
                        lExternalReference = New QDbWhereUsedInfo(QDeWhereUsedType.UsedNodeExternal, iUsed)
                        msExternalReferences.Add(lExternalReference)
                        ' External used-nodes are marked loaded and shown expanded, unlike the
                        ' collapsed external root.
                        lExternalReference.Loaded = True
                        lExternalReference.Expanded(QDeAreaType.WhereUsedInfo) = True
                    End If
                End If
                ' The loop stops early once both kinds exist, because later entries cannot create
                ' more nodes.
                If lExternalReference IsNot Nothing AndAlso lInternalReference IsNot Nothing Then
                    Exit For
                End If
            Next
            'attach index element
            For Each vElement In iUsingList
                If vElement.Type = QDeWhereUsedType.UsingNodeInternal Then
                    lInternalReference.Children.Add(vElement, False)
                ElseIf vElement.Type = QDeWhereUsedType.UsingNodeExternal Then
                    lExternalReference.Children.Add(vElement, False)
                End If
            Next
        End If
    End Sub

    Public Shared Sub Display(ByVal iMainWindow As QDfMain)
        Dim lRoot As IQDView

        ' The whole tree is converted to a view on each call, so entries added since the last call
        ' appear when Display runs again.
        lRoot = msProtocolRoot.ToDisplay(QDeAreaType.WhereUsedInfo)
        iMainWindow.oWhereUsed.Root = lRoot
    End Sub

    Public Shared Function InternalReferences() As QDbWhereUsedInfo
        Return msInternalReferences
    End Function

    Public Shared Function ExternalReferences() As QDbWhereUsedInfo
        Return msExternalReferences
    End Function

    ''' <exclude/>	
    Public Shared Function ExternalReferencesGet(ByVal iElement As QDbElement, ByVal cWhereUsedList As QDcWhereUsedInfo, ByVal iIgnoreList As QDcElement) As Boolean
        Dim lReturnTable As New Communication.RZX0.RSZ_X_WHERE_USED_INFOTable
        Dim lline As Communication.RZX0.RSZ_X_WHERE_USED_INFO
        Dim lWhereUsed As QDbWhereUsedInfo
        Dim lIsQuery As Boolean
        Dim lResult As Integer
        Dim lFound As Boolean = False
        Dim lAppException As Communication.BExRfcException = Nothing

        ' Queries, filters and variables are looked up with the query flag set; every other
        ' element type is looked up with it cleared.
        lIsQuery = TypeOf iElement Is QDbQuery OrElse TypeOf iElement Is QDbFilter OrElse TypeOf iElement Is QDbVariable
        Try
            Communication.CommunicationFactory.RZX0.rszxWhereUsedListGet(iElement.Uid, lIsQuery, lReturnTable, lResult)
        Catch lAppException
            ' A call that throws is turned into result 20000 and passed, with the exception, to
            ' GetServerError, so both kinds of failure share one error path.
            lResult = 20000
        End Try
        ' Rows are read only when GetServerError returns True. When it returns False, the else
        ' branch sets lFound, so the function reports True on that path as well.
        If QDbMessageManager.GetServerError(lResult, lAppException, QDeMessageType.Discrete, "") Then
            For Each lline In lReturnTable
                lWhereUsed = New QDbWhereUsedInfo(QDeWhereUsedType.UsingNodeExternal)
                ' Rows that FromTable rejects are skipped without notice.
                If lWhereUsed.FromTable(lline) Then
                    ' A row is kept when it has no element, when there is no ignore list, or when
                    ' its element is not in that list.
                    If lWhereUsed.Element Is Nothing OrElse iIgnoreList Is Nothing OrElse Not iIgnoreList.Contains(lWhereUsed.Element) Then
                        cWhereUsedList.Add(lWhereUsed, True)
                        lFound = True
                    End If
                End If
            Next
        Else
            lFound = True
        End If
        ' The result is True when at least one row was kept or when the error check returned
        ' False.
        Return lFound
    End Function

End Class

''' <exclude/>	
Friend Class QDbSelectorVariableEditor
    Implements selector.api.ISelVariableEditor
    Private mSingleValuesOnly As Boolean
    Private mIntervalsOnly As Boolean
    ''' <summary>
    ''' This is the editor's own command manager, bound to a private QDfForm. EditVariable and
    ''' DeleteVariable run their commands through it.
    ''' </summary>
    Private mCommandManager As QDbCommandManager
    Private mDummyForm As QDfForm
    ''' <summary>
    ''' This holds the variable most recently created or edited, and GetEditorResult reports from
    ''' it. Several failure paths below reset it to Nothing.
    ''' </summary>
    Private mVariable As QDbVariable

    Friend Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New()
        mDummyForm = New QDfForm
        mCommandManager = New QDbCommandManager(iApplicationData, mDummyForm)
    End Sub

    '-------------------------------------------------------------------------------
    Friend Function EditVariable(ByVal iVariable As QDbVariable) As Boolean
        Dim lView As IQDView
        Dim lCommand As QDbCommandBase
        Dim lSaveCommand As QDbCommandBase
        Dim lCommandContext As QDbCommandContext
        Dim lOldChanged As Boolean

        ' Without edit access nothing runs, and the function returns False.
        If iVariable.RequestAccessLevel(QDeAccess.Edit) Then
            lOldChanged = iVariable.Changed(False)
            ' The Changed flag is saved and cleared so that, after the edit command runs, a True
            ' value shows the editor made a change.
            iVariable.Changed(False) = False
            lView = iVariable.ToDisplay(QDeAreaType.Nil)
            lCommandContext = New QDbCommandContext
            lCommandContext.View = lView
            lCommand = mCommandManager.CommandGet("EditElement", lCommandContext)
            mCommandManager.DoExecuteCommand(lCommand)
            ' A save happens only when the edit succeeded, something changed and the change is
            ' granted. It runs queued, with a Variable-area context on the same view.
            If lCommand.ExecutionResult AndAlso iVariable.Changed(False) AndAlso iVariable.IsChangeGranted Then
                lSaveCommand = mCommandManager.CommandGet("SaveElement")
                lCommandContext = New QDbCommandContext
                lCommandContext.AreaType = QDeAreaType.Variable
                lCommandContext.View = lView
                lSaveCommand.SetCommandContext(lCommandContext)
                mCommandManager.DoExecuteCommandQueued(lSaveCommand)
                EditVariable = lSaveCommand.ExecutionResult
            Else
                ' Without a save, the old Changed flag is restored and the result stays False.
                iVariable.Changed(False) = lOldChanged
            End If
            ' The result is True only when both the save and the edit succeeded. Example: the edit
            ' succeeds but nothing changed, so no save runs, the function value stays False, and
            ' False AndAlso True gives False.
            EditVariable = EditVariable AndAlso lCommand.ExecutionResult
        End If
    End Function
    '-------------------------------------------------------------------------------
    Friend Function DeleteVariable(ByVal iVariable As QDbVariable) As Boolean
        Dim lView As IQDView
        Dim lCommandContext As New QDbCommandContext
        Dim lCommand As QDbCommandBase = Nothing

        ' No access check is made here; the Delete command decides, and its ExecutionResult is
        ' returned.
        lView = iVariable.ToDisplay(QDeAreaType.Nil)
        lCommandContext.View = lView
        lCommand = mCommandManager.CommandGet("Delete", lCommandContext)
        mCommandManager.DoExecuteCommand(lCommand)
        DeleteVariable = lCommand.ExecutionResult
    End Function

    '-------------------------------------------------------------------------------
    Public Sub SetRestrictions(ByVal iSingleValuesOnly As Boolean, ByVal iIntervalsOnly As Boolean) Implements selector.api.ISelVariableEditor.SetRestrictions
        mSingleValuesOnly = iSingleValuesOnly
        mIntervalsOnly = iIntervalsOnly
    End Sub

    Public Function NewVariable(ByVal iType As selector.api.SELTVariableType, Optional ByVal iInfoObjName As String = "", Optional ByVal iContextQDIsFilterArea As Boolean = False) As Boolean Implements selector.api.ISelVariableEditor.newVariable
        Dim lCharacteristic As QDbCharacteristic = Nothing
        Dim lVariableType As String = ""
        Dim lSize As Integer = 0

        Select Case iType
            Case selector.api.SELTVariableType.Characteristic
                ' A characteristic with this name is rejected outright with a message box.
                If iInfoObjName = "1VARIABLE" Then
                    QDgGlobal.MessageBox("Variable type not supported", "Variable Editor", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    Return False
                Else
                    lCharacteristic = QDbCharacteristic.Create(iInfoObjName)
                    ' Text and formula characteristics get the same type code and length as the
                    ' Text and Formula cases below. Any other characteristic keeps length 0.
                    Select Case True
                        Case TypeOf lCharacteristic Is QDmText
                            lVariableType = "3"
                            lSize = 60
                        Case TypeOf lCharacteristic Is QDmFormula
                            lVariableType = "4"
                            lSize = 32
                        Case Else
                            lVariableType = "1"
                    End Select
                End If

            Case selector.api.SELTVariableType.Text
                lVariableType = "3"
                lCharacteristic = QDmMetaBase.MetaText
                lSize = 60

            Case selector.api.SELTVariableType.Formula
                lVariableType = "4"
                lCharacteristic = QDmMetaBase.MetaFormula
                lSize = 32

            Case selector.api.SELTVariableType.Hierarchy
                lCharacteristic = QDbCharacteristic.Create(iInfoObjName)
                lVariableType = "5"

            Case selector.api.SELTVariableType.Hierarchynode
                lCharacteristic = QDbCharacteristic.Create(iInfoObjName)
                lVariableType = "2"

            ' An unsupported type leaves lCharacteristic Nothing, so no variable is made and the
            ' function returns False.
            Case Else
                QDgGlobal.MessageBox("Variable type not supported", "Variable Editor", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)

        End Select

        ' The authority check of the shared NewVariable command must also pass; otherwise nothing
        ' is created and the function returns False.
        If lCharacteristic IsNot Nothing AndAlso CType(QDbApplicationData.Commands()("NewVariable"), QDbCommandNewVariable).CreateVarAuthtyCheck = QDeCheckVarAuthty.CheckOk Then
            mVariable = New QDbVariable(lCharacteristic, iContextQDIsFilterArea)
            mVariable.VariableType.Value = lVariableType
            CType(mVariable, QDbSelection).Text.Value = QDgGlobal.TextPool("ZUR", "New Variable")
            ' The name is generated with the command manager's application data, after the type
            ' and text are set.
            mVariable.Name.Generate(mCommandManager.ApplicationData)
            mVariable.TextLength.Value = lSize
            NewVariable = EditVariable(mVariable)

            ' A variable that is still new after a failed edit is disposed and cleared, so
            ' GetEditorResult then returns empty values.
            If Not NewVariable AndAlso mVariable IsNot Nothing AndAlso mVariable.IsNew Then
                mVariable.Dispose()
                mVariable = Nothing
            End If

            If NewVariable AndAlso mVariable IsNot Nothing Then
                ' The variable is registered with its characteristic only after success, and only
                ' if it is not already there.
                If Not lCharacteristic.Variables.Contains(mVariable) Then
                    lCharacteristic.VariableAdd(mVariable)
                End If
            End If
        End If
    End Function

    Public Function EditVariableByName(ByVal iVarName As String) As Boolean Implements selector.api.ISelVariableEditor.editVariableByName
        ' An unknown name leaves mVariable Nothing, and the function returns False.
        mVariable = QDbVariable.GetVariableFromName(iVarName, "0")
        If mVariable IsNot Nothing Then
            EditVariableByName = EditVariable(mVariable)
            If Not EditVariableByName Then
                mVariable = Nothing
            End If
        End If
    End Function

    Public Function EditVariableByUID(ByVal iVarUID As String) As Boolean Implements selector.api.ISelVariableEditor.editVariableByUID
        mVariable = QDbVariable.GetVariableFromUid(iVarUID, "0")
        If mVariable IsNot Nothing Then
            EditVariableByUID = EditVariable(mVariable)
            ' mVariable is cleared only if it still holds the variable that was asked for.
            If Not EditVariableByUID AndAlso mVariable IsNot Nothing _
            AndAlso mVariable.Uid = iVarUID Then
                mVariable = Nothing
            End If
        End If
    End Function

    Public Function DeleteVariableByName(ByVal iVarName As String) As Boolean Implements selector.api.ISelVariableEditor.deleteVariableByName
        Dim lVariable As QDbVariable

        ' An unknown name returns False without running the delete.
        lVariable = QDbVariable.GetVariableFromName(iVarName, "0")
        If lVariable IsNot Nothing Then
            DeleteVariableByName = DeleteVariable(lVariable)
        End If
    End Function

    Public Function DeleteVariableByUID(ByVal iVarUID As String) As Boolean Implements selector.api.ISelVariableEditor.deleteVariableByUID
        Dim lVariable As QDbVariable

        lVariable = QDbVariable.GetVariableFromUid(iVarUID, "0")
        If lVariable IsNot Nothing Then DeleteVariableByUID = DeleteVariable(lVariable)
    End Function

    ''' <summary>
    ''' Copies the current variable's data through ISelVariable. With no variable, every output is
    ''' reset to an empty string, False or the zero enum value, so no value the caller passed in
    ''' remains.
    ''' </summary>
    Public Sub GetEditorResult(ByRef eVarUID As String, ByRef eVarName As String, ByRef eVarType As selector.api.SELTVariableType,
                               ByRef eVarText As String, ByRef eIsContextFree As Boolean,
                               ByRef eParameterSelection As selector.api.SELTParameterSelection,
                               ByRef eIsDate As Boolean, ByRef eIsVersion As Boolean) _
                                                                                      Implements selector.api.ISelVariableEditor.getEditorResult

        If mVariable IsNot Nothing Then
            With CType(mVariable, selector.api.ISelVariable)
                eVarUID = .Uid
                eVarName = .TechName
                eVarType = .VariableType
                eVarText = .LongText
                eIsContextFree = .IsContextFree
                eParameterSelection = .ParameterSelection
                eIsDate = .IsDate
                eIsVersion = .IsVersion
            End With
        Else
            eVarUID = ""
            eVarName = ""
            eVarType = CType(0, selector.api.SELTVariableType)
            eVarText = ""
            eIsContextFree = False
            eParameterSelection = CType(0, selector.api.SELTParameterSelection)
            eIsDate = False
            eIsVersion = False
        End If
    End Sub
End Class

' Base command that opens the selector dialog for pCharacteristic, lets the user edit its
' selections and records the prior state for undo. ExecuteCommand builds a selector context,
' hierarchy-aware when Hierarchy.IsHierarchy is True, lets SetContext apply value and variable
' permissions and multiplicities from ParameterSelection, and fills selections through the
' SetValues hook. After a confirmed dialog it stores pElement in the undo buffer before the
' GetValues hook reads the result. Subclasses supply the characteristic, hierarchy, element and
' buffers and override SetValues and GetValues, which are empty here; Undo and Redo replay the
' buffers' root elements.
Imports com.sap.bi.et.selector.BExSelectorDialog
Imports com.sap.bi.et.selector.api
Imports com.sap.bi.et.common.appl

Friend Class QDbCommandSelectorBase

    Inherits QDbCommandBase


    ''' <summary>
    ''' Dialog instance used while ExecuteCommand runs; it is reset to Nothing at the end of that
    ''' method.
    ''' </summary>
    Protected pSelector As SelUIDialog

    ''' <summary>
    ''' The element whose selection the dialog changes; its state goes to the undo buffer.
    ''' </summary>
    Protected pElement As QDbElement
    Protected pCharacteristic As QDbCharacteristic
    ''' <summary>
    ''' pUndoBuffer receives pElement's state before new selections are applied; Undo replays it
    ''' while filling pRedoBuffer, which Redo then replays.
    ''' </summary>
    Protected pUndoBuffer As QDbUndoRedoBuffer
    Protected pRedoBuffer As QDbUndoRedoBuffer

    ''' <summary>
    ''' Copied into AllowValues and AllowVariables of the selection object by SetContext.
    ''' </summary>
    Protected pWithValues As Boolean
    Protected pWithVariables As Boolean
    ''' <summary>
    ''' Chooses the multiplicity rules in SetContext; Init resets it to Standard.
    ''' </summary>
    Protected pParameterSelection As QDeParameterSelection

    ''' <summary>
    ''' the hierarchy of the Drilldown.
    ''' </summary>
    ''' <remarks></remarks>
    Protected pHierarchy As QDsHierarchy
    ''' <summary>
    ''' When False the selector opens with the hierarchy fixed: marked active and with VariableType
    ''' H.
    ''' </summary>
    Protected pHierarchyChangeable As Boolean = True

    Protected pF4QueryDesign As String

    ''' <summary>
    ''' Setting CustomSelectorType also sets pIsCustomSelectorType, marking the type as explicitly
    ''' chosen.
    ''' </summary>
    Protected pCustomSelectorType As SELTSelectorType
    Protected pIsCustomSelectorType As Boolean

    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("SelectorBase", QDgConstants.IconId.Edit, "", "")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Runs synchronously by default, so ExecuteCommand, Undo and Redo skip
        ' CommandPostprocessing unless IsAsync becomes True.
        pIsAsync = False
        pIsChanging = True
        pParameterSelection = QDeParameterSelection.Standard
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Property WithValues() As Boolean
        Get
            Return pWithValues
        End Get
        Set(ByVal Value As Boolean)
            pWithValues = Value
        End Set
    End Property

    Public Property WithVariables() As Boolean
        Get
            Return pWithVariables
        End Get
        Set(ByVal Value As Boolean)
            pWithVariables = Value
        End Set
    End Property

    Public Property ParameterSelection() As QDeParameterSelection
        Get
            Return pParameterSelection
        End Get
        Set(ByVal Value As QDeParameterSelection)
            pParameterSelection = Value
        End Set
    End Property

    Public Property Hierarchy() As QDsHierarchy
        Get
            Return pHierarchy
        End Get
        Set(ByVal Value As QDsHierarchy)
            pHierarchy = Value
        End Set
    End Property

    Public Property HierarchyChangeable() As Boolean
        Get
            Return pHierarchyChangeable
        End Get
        Set(ByVal Value As Boolean)
            pHierarchyChangeable = Value
        End Set
    End Property

    Public Property Characteristic() As QDbCharacteristic
        Get
            Return pCharacteristic
        End Get
        Set(ByVal value As QDbCharacteristic)
            pCharacteristic = value
        End Set
    End Property

    Public Property CustomSelectorType() As SELTSelectorType
        Get
            Return pCustomSelectorType
        End Get
        Set(ByVal iValue As SELTSelectorType)
            pCustomSelectorType = iValue
            pIsCustomSelectorType = True
        End Set
    End Property

    ''' <summary>
    ''' Needs pCharacteristic and Hierarchy to be set; with no characteristic nothing is shown and
    ''' False is returned. True comes back only when the message manager lets processing continue
    ''' and the dialog was confirmed.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean

        Dim lSuccess As Boolean

        If Not pCharacteristic Is Nothing Then

            Dim lShowSelector As Boolean
            Dim lSelContext As SelContext
            Dim lFullValues As ISelFullSelectedValues
            Dim lError As Integer
            Dim lException As Exception = Nothing

            Try

                pSelector = New SelUIDialog

                If psVariableEditor Is Nothing Then
                    psVariableEditor = New QDbSelectorVariableEditor(ApplicationData)
                End If

                ' With an active hierarchy the context is built from the hierarchy's keys, the
                ' HierarchyChangeable flag and the temporary join type, so the dialog opens on
                ' that hierarchy.
                If Hierarchy.IsHierarchy Then
                    Dim lKeyDate, lDateFrom, lDateTo As String
                    lKeyDate = ""
                    lDateFrom = ""
                    lDateTo = ""
                    Hierarchy.GetKeys(lKeyDate, lDateFrom, lDateTo)

                    lSelContext = SELContextFactory.GetDefaultContextByExtDate( _
                        SELTCaller.BeforValue, pCharacteristic.Name.Value, _
                        CurrentQuery.InfoProvider.Name.Value, lKeyDate, lDateFrom, lDateTo, "", _
                        Me.HierarchyChangeable, Hierarchy.TempHierJoinType)

                    If Not Me.HierarchyChangeable Then
                        lSelContext.SelectionObject.IsHierarchyActive = True
                        lSelContext.SelectionObject.VariableType = SELTVariableType.H
                    End If
                Else
                    lSelContext = SELContextFactory.GetDefaultContext(SELTCaller.BeforValue, _
                        pCharacteristic.Name.Value, CurrentQuery.InfoProvider.Name.Value)
                End If

                ' Factory-wide flag set on every run: True for the filter, filter-space and
                ' filter-state areas, False for any other area.
                SELContextFactory.ContextQDIsFilterArea = CurrentCommandContext.AreaType = QDeAreaType.Filter OrElse _
                        CurrentCommandContext.AreaType = QDeAreaType.FilterSpace OrElse CurrentCommandContext.AreaType = QDeAreaType.FilterState

                'Call context that customizes the selector
                SetContext(lSelContext)

                lFullValues = lSelContext.Selections
                ' Selections start empty so the dialog shows exactly what SetValues adds.
                lFullValues.Clear()

                SetValues(lFullValues)

                pSelector.Selections = lFullValues
                pSelector.SelectorContext = lSelContext

                ' A read mode set at query design time overrides the context's read mode; NotSet
                ' keeps it unchanged.
                If (pSelector.SelectorContext.SelectionObject.QueryDesignTimeReadMode <> SELTReadMode.NotSet) Then
                    pSelector.SelectorContext.SelectionObject.ReadMode = pSelector.SelectorContext.SelectionObject.QueryDesignTimeReadMode
                End If

                lShowSelector = pSelector.ShowSelector()

            Catch ex As selector.api.SelSelectorException
                lException = ex
                lError = 20000
            Catch ex As communication.BExRfcException
                lException = ex
                lError = 20000
            End Try

            ' The element goes to undo before GetValues runs, so the buffer holds the selection as
            ' it was before the dialog; swapping the two steps would store the new values instead.
            If QDbMessageManager.GetServerError(lError, lException, MessageBoxButtons.OKCancel, "") Then
                If lShowSelector Then
                    If Not pElement Is Nothing Then
                        pElement.ToUndo(pUndoBuffer, Nothing)
                    End If
                    lFullValues = pSelector.Selections
                    GetValues(lFullValues)
                    lSuccess = True
                End If
            End If
        End If

        ' Asynchronous commands do their postprocessing here as the last step of execution.
        If IsAsync Then
            CommandPostprocessing()
        End If

        pSelector = Nothing

        Return lSuccess
    End Function

    Protected Overrides Sub AfterCommandExecute()

        QDbElement.RaiseUsingEventsClear()

        MyBase.AfterCommandExecute()
    End Sub

    ''' <summary>
    ''' Replays the undo buffer's root element and passes pRedoBuffer so the change can be redone;
    ''' it relies on pUndoBuffer having a root element.
    ''' </summary>
    Public Overrides Function Undo() As Boolean
        Dim lSuccess As Boolean = pUndoBuffer.RootElement.Undo(pUndoBuffer, pRedoBuffer)

        If IsAsync Then
            CommandPostprocessing()
        End If

        Return lSuccess
    End Function

    Public Overrides Function Redo() As Boolean
        Dim lSuccess As Boolean = pRedoBuffer.RootElement.Redo(pRedoBuffer)

        If IsAsync Then
            CommandPostprocessing()
        End If

        Return lSuccess
    End Function

    ''' <summary>
    ''' Any presentation not listed maps to SELTPresentation.Default.
    ''' </summary>
    Private Function ToSELTPresentation(ByVal iTechnicalNamePresentation As QDeTechnicalNamePresentation) As SELTPresentation
        Select Case iTechnicalNamePresentation
            Case QDeTechnicalNamePresentation.Text
                Return SELTPresentation.Text
            Case QDeTechnicalNamePresentation.KeyText
                Return SELTPresentation.KeyText
            Case QDeTechnicalNamePresentation.TextKey
                Return SELTPresentation.TextKey
            Case QDeTechnicalNamePresentation.Key
                Return SELTPresentation.Key
            Case Else
                Return SELTPresentation.Default
        End Select
    End Function


    ''' <summary>
    ''' Runs after the context is created and before its selections are filled, so the
    ''' multiplicities set here are in force when SetValues adds values.
    ''' </summary>
    Protected Overridable Sub SetContext(ByVal iContext As ISelContext)
        ' In offline mode values come from QDbSelectorMetaDataProvider instead of the context's
        ' own source.
        If QDgGlobal.IsOfflineMode Then
            iContext.ValueSource = New QDbSelectorMetaDataProvider
        End If
        iContext.SelectionObject.VariableEditor = psVariableEditor
        iContext.DisplayFormat = ToSELTPresentation(QDgGlobal.TechnicalNamePresentation)
        iContext.SelectionObject.PresentationType = iContext.DisplayFormat
        iContext.SelectionObject.AllowValues = WithValues
        iContext.SelectionObject.AllowVariables = WithVariables
        Select Case ParameterSelection
            ' Value: no single values, ranges or hierarchy nodes may be selected.
            Case QDeParameterSelection.Value
                iContext.SelectionObject.ValueMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectionObject.RangeMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectionObject.HierMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectorType = SELTSelectorType.Standard
            Case QDeParameterSelection.SingleValue 'BOSLight subtype: only one value allowed, no ranges.
                ' Nevertheless there is no parameter interval except Equal.
                iContext.SelectionObject.ValueMultiplicity = SELTMultiplicity.SinleValue
                iContext.SelectionObject.RangeMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectionObject.HierMultiplicity = SELTMultiplicity.SinleValue
                iContext.SelectorType = SELTSelectorType.Standard
            ' Several single values, no ranges, one hierarchy node, no interval operations and no
            ' exclude option.
            Case QDeParameterSelection.SingleValueWithoutExcludes 'BOS light without exclude
                iContext.SelectionObject.ValueMultiplicity = SELTMultiplicity.Multiply
                iContext.SelectionObject.RangeMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectionObject.HierMultiplicity = SELTMultiplicity.SinleValue
                iContext.SelectorType = SELTSelectorType.WithoutIntervalOperations
                iContext.SelectionObject.AllowExcludeOption = False
            ' Range: a single range, with no single values or hierarchy nodes.
            Case QDeParameterSelection.Range
                iContext.SelectionObject.ValueMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectionObject.RangeMultiplicity = SELTMultiplicity.SinleValue
                iContext.SelectionObject.HierMultiplicity = SELTMultiplicity.NoValues
                iContext.SelectorType = SELTSelectorType.Standard
            ' Standard and any other value: multiple values and hierarchy nodes; ranges are
            ' allowed only when no hierarchy is active.
            Case Else
                iContext.SelectionObject.ValueMultiplicity = SELTMultiplicity.Multiply
                If Hierarchy.IsHierarchy Then
                    iContext.SelectionObject.RangeMultiplicity = SELTMultiplicity.NoValues
                Else
                    iContext.SelectionObject.RangeMultiplicity = SELTMultiplicity.Multiply
                End If

                iContext.SelectionObject.HierMultiplicity = SELTMultiplicity.Multiply

                iContext.SelectorType = SELTSelectorType.WithoutIntervalOperations
        End Select
    End Sub

    ''' <summary>
    ''' Hook to prefill selections before the dialog opens; the base adds nothing, so the dialog
    ''' starts empty.
    ''' </summary>
    Protected Overridable Sub SetValues(ByVal iValues As ISelFullSelectedValues)

    End Sub

    ''' <summary>
    ''' Hook to read confirmed selections back, called only after a confirmed dialog and after the
    ''' undo snapshot; the base ignores them.
    ''' </summary>
    Protected Overridable Sub GetValues(ByVal iValues As ISelFullSelectedValues)

    End Sub

End Class

' Lets the user choose the presentation hierarchy of the drilldown behind the first view in the
' command context. ExecuteCommand takes that drilldown, then uses the pooled selector dialog when
' QDgGlobal.IsConnected is True and a local QDfHierarchySelect dialog otherwise. In the selector
' path SetValues copies the current hierarchy keys into the dialog's selections and GetValues
' writes the confirmed choice back into pHierarchy and the drilldown; the local dialog writes
' straight into the hierarchy. After a confirmed choice AfterSelection reloads hierarchy metadata
' and requests a redisplay, and pIsChanging records whether anything was chosen.
Imports com.sap.bi.et.selector.api

Friend Class QDbCommandSelectHierarchy

    Inherits QDbCommandBase

    ''' <summary>
    ''' The characteristic to which the hierarchy belongs
    ''' </summary>
    ''' <remarks></remarks>
    Protected pCharacteristic As QDbCharacteristic

    ''' <summary>
    ''' The currently selected drilldown. This is passed to the SelectHierarchy function.
    ''' </summary>
    ''' <remarks></remarks>
    Protected pDrilldown As QDbDrilldown
    ''' <summary>
    ''' Hierarchy being edited; SelectHierarchy takes it from the drilldown's PresentationHierarchy,
    ''' SetValues reads it and GetValues replaces it or sets it to Nothing.
    ''' </summary>
    Protected pHierarchy As QDsHierarchy


    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("SelectHierarchy", QDgConstants.IconId.ValueHelp, "421", "F4")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
        pDrilldown = Nothing
        pCharacteristic = Nothing
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
        pDrilldown = Nothing
        pCharacteristic = Nothing
    End Sub

    ''' <summary>
    ''' Offline path: fills the dialog from the drilldown's presentation hierarchy and, only when
    ''' the user confirms with OK, writes name, version, date-to and temporary join type back into
    ''' that hierarchy. Any other dialog result returns False and leaves the hierarchy unchanged.
    ''' </summary>
    Private Function SelectHierarchyLocal(ByVal iDrilldown As QDbDrilldown) As Boolean
        Dim lSelectHierarchy As New QDfHierarchySelect
        Dim lResult As Boolean
        Dim lHierarchy As QDsHierarchy

        lHierarchy = iDrilldown.PresentationHierarchy

        lSelectHierarchy.Characteristic = iDrilldown.Characteristic
        ' The dialog's three properties are handed to GetKeys so the dialog opens on the
        ' hierarchy's current name, version and date-to.
        lHierarchy.GetKeys(lSelectHierarchy.HierarchyName, lSelectHierarchy.HierarchyVersion, lSelectHierarchy.HierarchyDateTo)
        lSelectHierarchy.HierarchyTHJT = lHierarchy.TempHierJoinType

        If lSelectHierarchy.ShowDialog() = DialogResult.OK Then
            lHierarchy.SetConstantName(lSelectHierarchy.HierarchyName)
            lHierarchy.SetConstantVersion(lSelectHierarchy.HierarchyVersion)
            lHierarchy.SetConstantDateTo(lSelectHierarchy.HierarchyDateTo)
            lHierarchy.TempHierJoinType = lSelectHierarchy.HierarchyTHJT
            lResult = True
        End If

        lSelectHierarchy.Dispose()
        Return lResult
    End Function

    '*****************************************************
    '* Name: Execute
    '*****************************************************
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lSuccessSelect As Boolean = False

        If CurrentCommandContext.Views Is Nothing Then
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & " no views in commandcontext")
            Return False
        End If

        ' Only the first view's model object is considered, even when several views are in the
        ' context.
        If TypeOf CurrentCommandContext.FirstView.ModelObject Is QDbDrilldown Then
            pDrilldown = CType(CurrentCommandContext.FirstView.ModelObject, QDbDrilldown)
        Else
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & " model object must be drilldown")
        End If

        If QDgGlobal.IsConnected Then
            lSuccessSelect = SelectHierarchy(pDrilldown)
        Else
            lSuccessSelect = SelectHierarchyLocal(pDrilldown)
        End If

        If lSuccessSelect Then
            AfterSelection()
        End If

        ' A cancelled dialog leaves pIsChanging False, so only an actual selection counts as a
        ' change.
        pIsChanging = lSuccessSelect

        Return lSuccessSelect

    End Function

    ''' <summary>
    ''' Takes a selector from the application-data pool and adds it straight back, so the same
    ''' pooled instance remains available for later calls.
    ''' </summary>
    Protected Overridable Function GetHierarchySelector() As selector.BExSelectorDialog.SelUIHierarchySelector
        Dim lHierarchySelect As selector.BExSelectorDialog.SelUIHierarchySelector = Nothing
        lHierarchySelect = ApplicationData.PoolSelectHier.Get()
        ApplicationData.PoolSelectHier.Add(lHierarchySelect)
        Return lHierarchySelect
    End Function

    ''' <summary>
    ''' Builds a selector context for the drilldown's characteristic and the current query's
    ''' InfoProvider, prefills it through SetContext and SetValues, shows it, and on confirmation
    ''' copies the result back through GetValues. It returns the Boolean default False when the
    ''' characteristic is Nothing, the dialog is not confirmed or it hands back no selections.
    ''' </summary>
    Protected Overridable Function SelectHierarchy(ByVal iDrilldown As QDbDrilldown) As Boolean
        pCharacteristic = iDrilldown.Characteristic
        pHierarchy = iDrilldown.PresentationHierarchy

        Dim lSelContext As SelContext
        Dim lFullValues As selector.api.ISelFullSelectedValues

        Dim lShowSelector As Boolean

        Dim lHierarchySelect As selector.BExSelectorDialog.SelUIHierarchySelector = _
            GetHierarchySelector()

        ' The variable editor is created on first use only and reused by later executions.
        If psVariableEditor Is Nothing Then
            psVariableEditor = New QDbSelectorVariableEditor(ApplicationData)
        End If

        If Not pCharacteristic Is Nothing Then
            lSelContext = SELContextFactory.GetDefaultContext(SELTCaller.BeforValue, pCharacteristic.Name.Value, CurrentQuery.InfoProvider.Name.Value)
            lSelContext.SelectionObject.VariableEditor = psVariableEditor
            SetContext(lSelContext)

            lFullValues = lSelContext.Selections
            ' Selections are emptied first so the dialog shows exactly what SetValues adds: one
            ' entry for an active hierarchy, none otherwise.
            lFullValues.Clear()

            SetValues(lFullValues)

            lHierarchySelect.Selections = lFullValues
            lHierarchySelect.SelectorContext = lSelContext

            If Not CurrentCommandManager Is Nothing Then
                If Not CurrentCommandManager.ApplicationData Is Nothing Then
                    ' Maps the application's technical-name presentation onto the selector's
                    ' display format; unknown values fall back to Key, whereas
                    ' QDbCommandSelectorBase.ToSELTPresentation falls back to Default.
                    Select Case CurrentCommandManager.ApplicationData.TechnicalNamePresentation
                        Case QDeTechnicalNamePresentation.Key
                            lHierarchySelect.SelectorContext.DisplayFormat = SELTPresentation.Key
                        Case QDeTechnicalNamePresentation.Text
                            lHierarchySelect.SelectorContext.DisplayFormat = SELTPresentation.Text
                        Case QDeTechnicalNamePresentation.KeyText
                            lHierarchySelect.SelectorContext.DisplayFormat = SELTPresentation.KeyText
                        Case QDeTechnicalNamePresentation.TextKey
                            lHierarchySelect.SelectorContext.DisplayFormat = SELTPresentation.TextKey
                        Case Else
                            lHierarchySelect.SelectorContext.DisplayFormat = SELTPresentation.Key
                    End Select
                End If
            End If

            lShowSelector = lHierarchySelect.ShowSelector()

            If lShowSelector AndAlso Not lHierarchySelect.Selections Is Nothing Then
                lFullValues = lHierarchySelect.Selections
                GetValues(lFullValues)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Only enables variables; no value source, multiplicities or display format are set here.
    ''' </summary>
    Protected Overridable Sub SetContext(ByVal iContext As ISelContext)
        iContext.SelectionObject.AllowVariables = True
    End Sub

    ''' <summary>
    ''' Prefills at most one selected value, and only when pHierarchy.IsHierarchy is True; otherwise
    ''' the collection stays empty.
    ''' </summary>
    Protected Overridable Sub SetValues(ByVal iValues As selector.api.ISelFullSelectedValues)
        Dim lAppValue As selector.api.ISelFullSelectedValue = iValues.CreateSelectedValue

        If pHierarchy.IsHierarchy Then
            lAppValue.HierName = QDgGlobal.GetValue(pHierarchy.Name)
            lAppValue.HierNameFlag = QDgGlobal.GetValueFlag(pHierarchy.Name)
            lAppValue.HierText = pHierarchy.Name.Text.Value

            lAppValue.HierVersion = QDgGlobal.GetValue(pHierarchy.Version)
            lAppValue.HierVersionFlag = QDgGlobal.GetValueFlag(pHierarchy.Version)
            If Not pHierarchy.Version Is Nothing Then
                lAppValue.HierVersionExt = pHierarchy.Version.Name  ' can only be internal value, never resolve does not fit
                lAppValue.HierVersionText = pHierarchy.Version.Name
            End If

            ' For an interval date-to the internal value goes to HierDateTo and the name to
            ' HierDateToExt; for any other flag the value itself goes to HierDateToExt, and
            ' GetValues reads it back the same way.
            lAppValue.HierDateToFlag = QDgGlobal.GetValueFlag(pHierarchy.DateTo)

            If lAppValue.HierDateToFlag = SELTLowHighFlag.Interval Then           ' can be range only, never resolve does not fit
                lAppValue.HierDateTo = QDgGlobal.GetValue(pHierarchy.DateTo)
                lAppValue.HierDateToExt = pHierarchy.DateTo.Name
                lAppValue.HierDateToText = QDgGlobal.GetText(pHierarchy.DateTo)
            Else
                lAppValue.HierDateToExt = QDgGlobal.GetValue(pHierarchy.DateTo)
                lAppValue.HierDateToText = QDgGlobal.GetText(pHierarchy.DateTo)
            End If

            lAppValue.TempHierValue = pHierarchy.TempHierJoinType
            ' An empty join type is flagged NotSet; any other text is passed as a single value.
            If lAppValue.TempHierValue = "" Then
                lAppValue.TempHierFlag = SELTLowHighFlag.NotSet
            Else
                lAppValue.TempHierFlag = SELTLowHighFlag.SingleValue
            End If

            iValues.Add(lAppValue)
        End If
    End Sub

    ''' <summary>
    ''' Only the first selected value is read and extra entries are ignored; an empty collection
    ''' sets pHierarchy to Nothing.
    ''' </summary>
    Protected Overridable Sub GetValues(ByVal iValues As selector.api.ISelFullSelectedValues)
        If iValues.Count > 0 Then
            Dim lFullValue As selector.api.ISelFullSelectedValue = iValues.Item(0)
            pHierarchy.Name = QDgGlobal.CreateValue(lFullValue.HierNameFlag, lFullValue.HierName, lFullValue.HierText, Nothing)

            pHierarchy.Version = QDgGlobal.CreateValue(lFullValue.HierVersionFlag, lFullValue.HierVersion, QDmMetaBase.MetaHierarchyVersion)

            ' Mirrors SetValues: an interval date-to comes from HierDateTo, every other flag from
            ' HierDateToExt.
            If lFullValue.HierDateToFlag = SELTLowHighFlag.Interval Then
                pHierarchy.DateTo = QDgGlobal.CreateValue(lFullValue.HierDateToFlag, lFullValue.HierDateTo, QDmMetaBase.MetaDate)
            Else
                pHierarchy.DateTo = QDgGlobal.CreateValue(lFullValue.HierDateToFlag, lFullValue.HierDateToExt, QDmMetaBase.MetaDate)
            End If

            pHierarchy.TempHierJoinType = lFullValue.TempHierValue

        Else
            pHierarchy = Nothing
        End If

        If Not pDrilldown Is Nothing Then
            pDrilldown.PresentationHierarchy = pHierarchy
            pDrilldown.HierarchyActive.Value = Not pDrilldown.PresentationHierarchy.Name Is Nothing
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the drilldown after a confirmed choice: reloads hierarchy metadata for its
    ''' characteristic, derives HierarchyActive from WithHierarchy, clears Changed and asks for a
    ''' text-only redisplay. It returns the Boolean default False, which ExecuteCommand ignores.
    ''' </summary>
    Protected Overridable Function AfterSelection() As Boolean
        If Not pDrilldown Is Nothing Then
            pDrilldown.PresentationHierarchy.GetHierachyMeta(pDrilldown.Characteristic, True)
            pDrilldown.HierarchyActive.Value = pDrilldown.WithHierarchy
            pDrilldown.Changed = False
            pDrilldown.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
        End If
    End Function

    ''' <summary>
    ''' Ignores iForce and always applies the same visibility state.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, False)
    End Sub

End Class

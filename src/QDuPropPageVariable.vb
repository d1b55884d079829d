' Property page that shows and edits one or more planning variables, where each selected view
' holds either a QDbVariable or a QDbRange whose Low end is a variable. ToDialog collects every
' property from all selected variables into QDpPropertyMulti collectors, resets every control to
' visible and editable, and applies a layout chosen by variable type. It then fills the controls
' and runs the value-changed handlers, which hide or lock controls according to the type,
' processing, replace-object, replace-with, dimension and represents combos. InitUI must run
' before ToDialog, because it creates the default-values tree root and the cloned select/remove
' commands that ToDialog and UpdateCommand use without null checks. The validation handlers write
' query and variable references back into the first view's variable. The F4 buttons open selection
' commands through the page's command manager.
Imports com.sap.bi.et.selector.api

Friend Class QDuPropPageVariable
    Inherits QDuPropPageBase


    ''' <summary>
    ''' InitializeComponent runs before OnNew, so an override of OnNew already sees every designer
    ''' control created.
    ''' </summary>
    Public Sub New()
        MyBase.New
        InitializeComponent()
        OnNew
    End Sub


    ''' <summary>
    ''' Empty hook that subclasses can override; it is the last step of the constructor.
    ''' </summary>
    Protected Overridable Sub OnNew()

    End Sub

#Region "Declarations"

    ''' <summary>
    ''' Display context for the Variable area, created in InitUI; ToDialog passes it to the
    ''' variable's ToDisplay to build the default-values tree for this page.
    ''' </summary>
    Private mDisplayContext As QDbDisplayContext

    'F4 only for values of variable of representation list
    Private mRoot As QDbViewNode
    Private mSelectValuesCommandContext As QDbCommandContext
    ''' <summary>
    ''' Page-owned copy of the registered "SelectValues" command, bound to the change-default-values
    ''' button; InitCommand creates it and UpdateCommand sets its parameter selection from the
    ''' represents combo.
    ''' </summary>
    Private mCommandSelectValues As QDbCommandSelectValues
    Private mRemoveValuesCommandContext As QDbCommandContext
    ''' <summary>
    ''' Page-owned copy of the registered "RemoveVariableDefaultValues" command, bound to the remove
    ''' button; UpdateCommand hands it the page's current views.
    ''' </summary>
    Private mCommandRemoveValues As QDbCommandRemoveVariableDefaultValues

    ''' <summary>
    ''' Each of these three WithEvents fields is assigned the F4 button of a text field in InitUI;
    ''' the Handles clauses of the F4 click handlers only attach once the field holds that button.
    ''' </summary>
    Private WithEvents mReplaceSourceF4 As QDiButtonCommand
    Private WithEvents mPersonalizationVarF4 As QDiButtonCommand
    Private WithEvents mValueSetF4 As QDiButtonCommand

    Private Const cDoesNotExist As String = " does not exist"

#End Region

#Region "UI"

    'always show descriptions, never show technical names
    Protected Overrides Sub InitUI
        ' Every tree node built through this context belongs to the Variable area.
        mDisplayContext = New QDbDisplayContext(QDeAreaType.Variable)
        ' Each page (Properties pane, edit dialog) keeps its own views of the variable's default values.
        mDisplayContext.ViewKeyExtension = Me.GetHashCode.ToString
        ' Placeholder root with an empty key, so that ToDialog can always clear and detach mRoot,
        ' even before any variable has been shown.
        mRoot = QDbViewNode.Create(mDisplayContext, "")
        'buttons
        oButtonChangeDefaultValues.InheritVisible = False 'Probleme mit SF (wird immer wieder sichtbar
        oButtonChangeDefaultValues.InheritText = False
        ' The change button shows its text, while the remove button shows only an icon.
        oButtonChangeDefaultValues.PresentationStyle = QDiButtonCommand.Presentation.Text
        oButtonRemoveDefaultValues.PresentationStyle = QDiButtonCommand.Presentation.Icon

        'combos

        oComboVariableType.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboVariableProcessingType.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboVariableCharacteristic.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oComboReplaceObject.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboReplaceWith.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboReplaceWith.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oDefaultInterval.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text

        'F4

        'replace source
        mReplaceSourceF4 = oTextReplaceSource.oButtonF4
        ' Turns on the F4 button of the replace-source field; its click is handled by
        ' mReplaceSourceF4_Click through the field captured just above.
        oTextReplaceSource.WithF4 = True
        oTextReplaceSource.oButtonF4.PresentationStyle = QDiButtonCommand.Presentation.Icon

        'variable
        oComboVariableRepresents.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboVariableRepresents.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oComboVariableIs.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboVariableIs.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty

        'personlization var f4
        mPersonalizationVarF4 = oTextPersonalizationVariable.oButtonF4

        'unit
        oComboDimension.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oComboDimension.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oComboCurrency.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oComboUnit.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty

        '(edit) text

        'general
        oTextTechnicalName.CheckTechnicalName = True

        'details: base settings
        oTextOffsetStart.CheckInteger = True
        oTextOffsetLength.CheckInteger = True
        'details: input
        oTextInputFieldLength.CheckInteger = True

        'default values
        mValueSetF4 = oTextBoxDefaultValue.oButtonF4

        'currency/unit
        oTextInputFieldLength.IsNumber = True
        ' Commands are wired here, before the base class finishes its own UI setup, so they exist
        ' before any ToDialog call.
        InitCommand()
        MyBase.InitUI

    End Sub

    ''' <summary>
    ''' Idempotent: each command is looked up and cloned only while its field is still Nothing. The
    ''' page then works on the clone and not on the registry's instance, so the area type and
    ''' parameter selection it sets stay with this page. If the registry returns Nothing, the field
    ''' stays Nothing and the button gets no command.
    ''' </summary>
    Private Sub InitCommand()
        If mCommandSelectValues Is Nothing Then
            ' CType with a Nothing lookup result gives Nothing, which the following check catches.
            mCommandSelectValues = CType(QDbApplicationData.Commands.Item("SelectValues"), QDbCommandSelectValues)
            If Not mCommandSelectValues Is Nothing Then
                mCommandSelectValues = CType(mCommandSelectValues.Clone, QDbCommandSelectValues)
                mCommandSelectValues.CurrentCommandContext.AreaType = QDeAreaType.Variable
                oButtonChangeDefaultValues.Command = mCommandSelectValues
            End If
        End If
        If mCommandRemoveValues Is Nothing Then
            mCommandRemoveValues = CType(QDbApplicationData.Commands.Item("RemoveVariableDefaultValues"), QDbCommandRemoveVariableDefaultValues)
            If Not mCommandRemoveValues Is Nothing Then
                mCommandRemoveValues = CType(mCommandRemoveValues.Clone, QDbCommandRemoveVariableDefaultValues)
                mCommandRemoveValues.CurrentCommandContext.AreaType = QDeAreaType.Variable
                oButtonRemoveDefaultValues.Command = mCommandRemoveValues
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the represents code to the select-values command. For example, "M" gives Multi, "I"
    ''' gives Interval, "S" gives Single, and "T" or an empty value fall to Case Else and give Nil.
    ''' Only "P" also sets CustomSelectorType; in every other case it keeps whatever it held before.
    ''' The remove command then receives the page's current views, so it acts on the variables being
    ''' shown.
    ''' </summary>
    Private Sub UpdateCommand()
        Select Case oComboVariableRepresents.Value
            Case "P"
                mCommandSelectValues.ParameterSelection = QDeParameterSelection.Parameter
                mCommandSelectValues.CustomSelectorType = SELTSelectorType.Parameter
            Case "M"
                mCommandSelectValues.ParameterSelection = QDeParameterSelection.Multi
            Case "I"
                mCommandSelectValues.ParameterSelection = QDeParameterSelection.Interval
            Case "S"
                mCommandSelectValues.ParameterSelection = QDeParameterSelection.Single
            Case Else
                mCommandSelectValues.ParameterSelection = QDeParameterSelection.Nil
        End Select
        ' Area type and WithVariables are set again on every refresh, whatever the represents
        ' code.
        mCommandSelectValues.CurrentCommandContext.AreaType = QDeAreaType.Variable
        mCommandSelectValues.WithVariables = False

        'remove values
        mCommandRemoveValues.CurrentCommandContext.Views = CommandContext.Views
    End Sub

    ''' <summary>
    ''' Base texts come first. Each label is then read from the text pool by key, with the second
    ''' argument as the fallback text.
    ''' </summary>
    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()

        'general
        oPageGeneral.Text = QDgGlobal.TextPool("300", "General")
        oTextDescription.Text = QDgGlobal.TextPool("270", "Description")
        oTextDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text")
        oTextTechnicalName.Text = QDgGlobal.TextPool("269", "Technical name")
        oComboBoxDefaultTextPresentation.Text = QDgGlobal.TextPool("ZXN", "Initial Settings")
        oComboVariableType.Text = QDgGlobal.TextPool("ZXM", "Variable Type")
        oComboVariableProcessingType.Text = QDgGlobal.TextPool("ZXL", "Process As")
        oComboVariableCharacteristic.Text = QDgGlobal.TextPool("ZXK", "Referenced Characteristic")
        'details
        oPageDetails.Text = QDgGlobal.TextPool("061", "Details")
        oDefaultBaseSettings.Text = QDgGlobal.TextPool("ZXJ", "Base settings")
        oComboVariableRepresents.Text = QDgGlobal.TextPool("ZXI", "Variable Represents")
        oComboVariableIs.Text = QDgGlobal.TextPool("ZXH", "Variable Is")
        oCheckInput.Text = QDgGlobal.TextPool("ZXG", "Variable value can be entered by user")
        oTextInputFieldLength.Text = QDgGlobal.TextPool("ZXF", "Length of input field")
        oDefaultPersonalization.Text = QDgGlobal.TextPool("ZXE", "Personalization")
        oTextPersonalizationVariable.Text = QDgGlobal.TextPool("ZXD", "Take personalization data from this variable")
        'replacement path
        oPageReplacementPath.Text = QDgGlobal.TextPool("ZYY", "Replacement Path")
        oDefaultReplacementRule.Text = QDgGlobal.TextPool("ZXC", "Replacement Rule")
        oComboReplaceObject.Text = QDgGlobal.TextPool("531", "Replace from")
        ' Fixed label that ReplaceObjectValueChangedHandler overwrites with the pooled "Query" or
        ' "Variable" text whenever the replace object is "Q" or "V".
        oTextReplaceSource.Text = "Query/Variable:"
        oComboReplaceWith.Text = QDgGlobal.TextPool("ZXB", "Replace with")
        oComboReplaceAttribute.Text = QDgGlobal.TextPool("177", "Attribute")
        oCheckAsBoolean.Text = QDgGlobal.TextPool("ZWZ", "Evaluate result as boolean (True=1; False=0)")
        oUseStartView.Text = QDgGlobal.TextPool("534", "Use query start view")
        oDefaultInterval.Text = QDgGlobal.TextPool("ZWY", "Interval usage")
        oDefaultOffset.Text = QDgGlobal.TextPool("ZWX", "Offset setting")
        oTextOffsetStart.Text = QDgGlobal.TextPool("527", "Offset Start")
        oTextOffsetLength.Text = QDgGlobal.TextPool("528", "Offset Length")
        'unit/currency
        oPageUnit.Text = QDgGlobal.TextPool("ZWU", "Currency/Unit")
        oDefaultDimensions.Text = QDgGlobal.TextPool("ZWT", "Dimension Settings")
        oComboDimension.Text = QDgGlobal.TextPool("071", "Dimensions")
        oComboCurrency.Text = QDgGlobal.TextPool("ZWR", "Currency")
        oComboUnit.Text = QDgGlobal.TextPool("ZWQ", "Unit")
        'default values
        oPageDefaultValues.Text = QDgGlobal.TextPool("ZWP", "Default Values")
        ' The default-values group takes the same caption as its tab.
        oDefaultDefaultValues.Text = oPageDefaultValues.Text
        oButtonChangeDefaultValues.Text = QDgGlobal.TextPool("ZWO", "Change default values")
        'last changed
        oGroupLastChanged.Text = QDgGlobal.TextPool("440", "Last Changed On/By")
        oLabelConstantSelection.Text = QDgGlobal.TextPool("529", "divided by")
        oCheckContextFree.Text = QDgGlobal.TextPool("530", "Variable is context independant")
        'special
        oPageSpecial.Text = QDgGlobal.TextPool("329", "Special")
        oUID.Text = QDgGlobal.TextPool("439", "UID")
    End Sub

#End Region

#Region "From Context"

    ''' <summary>
    ''' Loads the selection into the controls in stages. It gathers values from all views, resets
    ''' the layout, applies the single-selection layout and the tree, fills the combos with their
    ''' handlers run in dependency order, and then sets the F4 and read-only states. Everything
    ''' except the final ReadOnly and the base call is skipped when there is no command context.
    ''' </summary>
    Protected Overrides Sub ToDialog()
        Dim lView As IQDView
        Dim lVariable As QDbVariable = Nothing

        Dim lReadOnly As Boolean
        ' Each collector gathers one property from every selected variable; the matching control
        ' is later filled from it through FromPropertyMulti.
        Dim lDescriptionMulti As New QDpPropertyMulti
        ' Receives a value only when exactly one view is selected, so with several views the
        ' technical-name field is filled from an empty collector.
        Dim lTechnicalNameMulti As New QDpPropertyMulti
        Dim lVariableTypeMulti As New QDpPropertyMulti
        Dim lProcessingTypeMulti As New QDpPropertyMulti
        Dim lCharacteristicMulti As New QDpPropertyMulti
        Dim lRepresentsMulti As New QDpPropertyMulti
        Dim lIsMulti As New QDpPropertyMulti
        Dim lInputMulti As New QDpPropertyMulti
        Dim lInputFieldLengthMulti As New QDpPropertyMulti
        Dim lPersonalizationMulti As New QDpPropertyMulti
        Dim lIntervalMulti As New QDpPropertyMulti
        Dim lReplaceObjectMulti As New QDpPropertyMulti
        Dim lReplaceSourceMulti As New QDpPropertyMulti
        Dim lReplaceSourceAttributeMulti As New QDpPropertyMulti
        Dim lReplaceWithMulti As New QDpPropertyMulti
        Dim lAsBooleanMulti As New QDpPropertyMulti
        Dim lUseStartViewMulti As New QDpPropertyMulti
        Dim lOffsetStartMulti As New QDpPropertyMulti
        Dim lOffsetLengthMulti As New QDpPropertyMulti
        Dim lDimensionMulti As New QDpPropertyMulti
        Dim lCurrencyMulti As New QDpPropertyMulti
        Dim lUnitMulti As New QDpPropertyMulti
        Dim lContextFreeMulti As New QDpPropertyMulti
        Dim lDefaultValueContainerMulti As New QDpPropertyMulti
        Dim lUIDMulti As New QDpPropertyMulti

        ' Without a command context, ReadOnly is set from lReadOnly, which is still False, and
        ' nothing is loaded.
        If Not CommandContext Is Nothing Then
            For Each lView In CommandContext.Views
                ' Three cases: a variable is taken directly, a range contributes its Low end, and
                ' anything else yields Nothing and is skipped.
                If TypeOf lView.ModelObject Is QDbVariable Then
                    lVariable = CType(lView.ModelObject, QDbVariable)
                ElseIf TypeOf lView.ModelObject Is QDbRange Then
                    ' A range always makes the whole page read-only. CanDisplay lets a range
                    ' through only when its Low end is a variable and it has no High end.
                    lVariable = CType(CType(lView.ModelObject, QDbRange).Low, QDbVariable)
                    lReadOnly = True
                Else
                    lVariable = Nothing
                End If

                If Not (lVariable Is Nothing) Then
                    ' lReadOnly is sticky across the loop. For example, if the first view is an
                    ' editable variable and the second lacks change permission, the page ends up
                    ' read-only.
                    lReadOnly = (lReadOnly OrElse (Not lVariable.IsChangeGranted))
                    lDescriptionMulti.Add(lVariable.Text)
                    lVariableTypeMulti.Add(lVariable.VariableType)
                    lProcessingTypeMulti.Add(lVariable.ProcessingType)
                    lCharacteristicMulti.Add(lVariable.CharacteristicReference)
                    lRepresentsMulti.Add(lVariable.ParameterSelection)
                    lIsMulti.Add(lVariable.EntryType)
                    lInputMulti.Add(lVariable.VarInput)
                    lContextFreeMulti.Add(lVariable.IsContextFree)
                    lInputFieldLengthMulti.Add(lVariable.TextLength)
                    lPersonalizationMulti.Add(lVariable.PersonalizeFrom)
                    lIntervalMulti.Add(lVariable.ReplaceInterval)
                    lReplaceObjectMulti.Add(lVariable.ReplaceObject)
                    lReplaceSourceMulti.Add(lVariable.ReplaceSourceText)
                    lReplaceWithMulti.Add(lVariable.ReplaceWith)
                    lReplaceSourceAttributeMulti.Add(lVariable.ReplaceSourceAttribute)
                    lAsBooleanMulti.Add(lVariable.EvaluateAsBoolean)
                    lUseStartViewMulti.Add(lVariable.UseStartView)
                    lOffsetStartMulti.Add(lVariable.OffsetStart)
                    lOffsetLengthMulti.Add(lVariable.OffsetLength)
                    lDimensionMulti.Add(lVariable.DimensionSign)
                    lCurrencyMulti.Add(lVariable.CurrencyKey)
                    lUnitMulti.Add(lVariable.UnitKey)
                    lDefaultValueContainerMulti.Add(lVariable.StandardValueText)
                    lUIDMulti.Add(lVariable._UID)
                End If
            Next

            ' Paired with the EndInit call that follows UpdateCommand at the end of this block.
            BeginInit()

            'reset controls
            ResetControls()

            ' ResetControls has just made every control editable, so the type combo is locked
            ' again here; this page never lets the variable type change.
            Me.oComboVariableType.ReadOnly = True

            'singleselected
            If CommandContext.ViewsCount = 1 Then

                ' In single selection, the per-type layout methods only hide or lock controls,
                ' which is why the reset above must run first. Without it, controls hidden for a
                ' previous selection would stay hidden.
                lView = CommandContext.FirstView
                If TypeOf lView.ModelObject Is QDbVariable Then
                    lVariable = CType(lView.ModelObject, QDbVariable)
                Else
                    lVariable = DirectCast(DirectCast(lView.ModelObject, QDbRange).Low, QDbVariable)
                End If
                ToDialogVariable(lVariable)
            End If

            ' Points the select-values command at the selected object. A variable view is used
            ' directly; for a range, a fresh Nil-area display of its Low variable is used instead.
            If Me.CommandContext.ViewsCount = 1 Then
                lView = Me.CommandContext.FirstView
                If TypeOf lView.ModelObject Is QDbVariable Then
                    lVariable = DirectCast(lView.ModelObject, QDbVariable)
                    mCommandSelectValues.CurrentCommandContext.View = lView
                Else
                    lVariable = CType(CType(lView.ModelObject, QDbRange).Low, QDbVariable)
                    If Not lVariable Is Nothing Then
                        mCommandSelectValues.CurrentCommandContext.View = lVariable.ToDisplay(QDeAreaType.Nil)
                    End If
                End If
                If Not lVariable Is Nothing Then
                    lTechnicalNameMulti.Add(lVariable.Name)

                    ' The old root is emptied and detached from its tree view before being
                    ' replaced. The new root comes from the variable with this page's display
                    ' context, so its views are keyed to this page.
                    mRoot.Nodes.Clear()
                    mRoot.TreeView = Nothing
                    mRoot = lVariable.ToDisplay(mDisplayContext)
                    mRoot.TreeView = oTreeDefaultValues.trvTree
                    ' The technical name can be edited only while the variable is new.
                    oTextTechnicalName.ReadOnly = Not lVariable.IsNew()
                    oLastChanged.Text = lVariable.Description(QDeDescriptionType.LastChanged)
                    ' The last-changed group is shown only for reusable variables.
                    oGroupLastChanged.Visible = lVariable.Reusable
                End If
            Else
                ' With several views, or none, the name is locked and the default-values tree is
                ' emptied; mRoot keeps the old, now empty, root.
                Me.oTextTechnicalName.ReadOnly = True
                mRoot.Nodes.Clear()
                mRoot.TreeView = Nothing
            End If
            oTextDescription.FromPropertyMulti(lDescriptionMulti)
            oTextTechnicalName.FromPropertyMulti(lTechnicalNameMulti)

            'type & processing
            Me.oComboVariableType.DataProvider = QDmMetaBase.MetaVariableType
            ' Each combo gets its data provider before its values, so the list of allowed entries
            ' is in place when the selection is applied.
            Me.oComboVariableType.FromPropertyMulti(lVariableTypeMulti)
            Me.oComboVariableProcessingType.DataProvider = QDmMetaBase.MetaProcessingType
            Me.oComboVariableProcessingType.FromPropertyMulti(lProcessingTypeMulti)
            Me.oComboVariableIs.DataProvider = QDmMetaBase.MetaEntryType
            Me.oComboVariableIs.FromPropertyMulti(lIsMulti)

            'During a new creation the processing type is set by default. If processing type is Characteristic,
            'Referenced Characteristic needs to be set so that its reflected in the UI. This check is required for
            'restoring the default value of referenced characteristic through context menu
            If Not lVariable Is Nothing Then
                ' In single selection lVariable is the selected variable. Otherwise it is whatever
                ' the gathering loop assigned last: the last view's variable, or Nothing if that
                ' view was neither a variable nor a range. The handler reads the processing combo
                ' that was just filled.
                Me.ProcessingByValueChangedHandler(lVariable.VariableType.Value)
            End If

            'CHaracteristic reproducing method to show the list of characteristic in reproduced characteristic
            Me.oComboVariableCharacteristic.DataProvider = QDmMetaBase.MetaCharacteristic
            Me.oComboVariableCharacteristic.FromPropertyMulti(lCharacteristicMulti)

            'replacement paths
            Me.oComboReplaceObject.DataProvider = QDmMetaBase.MetaReplaceObject
            Me.oComboReplaceObject.FromPropertyMulti(lReplaceObjectMulti)

            ' Runs after the replace-object combo is filled and before the source text is loaded.
            ' For "Q" or "V" it relabels the source field, and for the other values it hides that
            ' field.
            Me.ReplaceObjectValueChangedHandler()
            Me.oTextReplaceSource.FromPropertyMulti(lReplaceSourceMulti)

            Me.oComboReplaceWith.DataProvider = QDmMetaBase.MetaReplaceWith
            Me.oComboReplaceWith.FromPropertyMulti(lReplaceWithMulti)
            ' Must follow the replace-object load, because it does nothing when the replace object
            ' is "Q" or "CM".
            Me.ReplaceWithValueChangedHandler()

            Me.oComboReplaceAttribute.DataProvider = QDmMetaBase.MetaReplaceAttribute
            oComboReplaceAttribute.FromPropertyMulti(lReplaceSourceAttributeMulti)

            'details
            'variable represents & entry
            Me.oComboVariableRepresents.DataProvider = QDmMetaBase.MetaParameterSelection
            Me.oComboVariableRepresents.FromPropertyMulti(lRepresentsMulti)
            ' Depends on the variable-type combo filled earlier and on the represents combo filled
            ' just above.
            Me.VariableRepresentsValueChangedHandler()

            Me.oCheckInput.FromPropertyMulti(lInputMulti)
            Me.oCheckContextFree.FromPropertyMulti(lContextFreeMulti)
            Me.oTextInputFieldLength.FromPropertyMulti(lInputFieldLengthMulti)

            Me.oTextPersonalizationVariable.FromPropertyMulti(lPersonalizationMulti)

            'replacement path
            Me.oDefaultInterval.DataProvider = QDmMetaBase.MetaReplaceInterval
            Me.oDefaultInterval.FromPropertyMulti(lIntervalMulti)
            'offset
            Me.oTextOffsetStart.FromPropertyMulti(lOffsetStartMulti)
            Me.oTextOffsetLength.FromPropertyMulti(lOffsetLengthMulti)
            Me.oCheckAsBoolean.FromPropertyMulti(lAsBooleanMulti)
            Me.oUseStartView.FromPropertyMulti(lUseStartViewMulti)
            'unit
            Me.oComboDimension.DataProvider = QDmMetaBase.MetaDimensionSign
            Me.oComboDimension.FromPropertyMulti(lDimensionMulti)
            ' Sets which of the currency combo, unit combo and "divided by" label are visible,
            ' from the dimension value.
            Me.DimensionValueChangedHandler()

            Me.oComboCurrency.DataProvider = QDmMetaBase.MetaCurrency
            Me.oComboCurrency.FromPropertyMulti(lCurrencyMulti)
            Me.oComboUnit.DataProvider = QDmMetaBase.MetaUnit
            Me.oComboUnit.FromPropertyMulti(lUnitMulti)

            'default values

            Me.oTreeDefaultValues.Root = mRoot
            Me.mRoot.TreeView = Me.oTreeDefaultValues.trvTree

            ' F4 on the default-value text box is offered only when the represents collector's
            ' Value is "T". A Nothing value, for example when nothing was collected, leaves F4
            ' off.
            If lRepresentsMulti.Value Is Nothing Then
                Me.oTextBoxDefaultValue.WithF4 = False
            Else
                If lRepresentsMulti.Value.ToString() = "T" Then
                    Me.oTextBoxDefaultValue.WithF4 = True
                Else
                    Me.oTextBoxDefaultValue.WithF4 = False
                End If
            End If
            oTextBoxDefaultValue.FromPropertyMulti(lDefaultValueContainerMulti)

            'UID
            Me.oUID.FromPropertyMulti(lUIDMulti)

            ' With several views these two fields are locked, since their validation handlers
            ' write only into the first view's variable.
            If Me.CommandContext.Views.Count > 1 Then
                Me.oTextReplaceSource.ReadOnly = True
                Me.oTextPersonalizationVariable.ReadOnly = True
            End If

            ' UpdateCommand reads the represents combo, so it must run after that combo is filled.
            UpdateCommand
            EndInit
        End If

        ' Applied even when there is no command context, after all per-control states have been
        ' set.
        Me.ReadOnly = lReadOnly

        MyBase.ToDialog
    End Sub

    ''' <summary>
    ''' Stores the presentation and also forwards it to the default-values tree, which the base page
    ''' does not reach itself.
    ''' </summary>
    Public Overrides Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal iTechnicalNamePresentation As QDeTechnicalNamePresentation)
            mTechnicalNamePresentation = iTechnicalNamePresentation
            Me.oTreeDefaultValues.TechnicalNamePresentation = iTechnicalNamePresentation
        End Set
    End Property

    ''' <summary>
    ''' Returns False whenever the base rejects the object. A range qualifies only when its Low end
    ''' is a variable, it has no High end, and that variable allows at least Change access. For
    ''' example, a range with a High end gives False even if its Low end is an editable variable.
    ''' Any other object qualifies only if it is a QDbVariable.
    ''' </summary>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        Dim lShowTab As Boolean

        If MyBase.CanDisplay(iModelObject) Then
            If TypeOf iModelObject Is QDbRange Then
                With CType(iModelObject, QDbRange)
                    lShowTab = (.LowIsVariable AndAlso (.High Is Nothing))
                    ' Runs only after the first test passed, so the cast to QDbVariable always
                    ' gets a variable.
                    If lShowTab Then lShowTab = (CType(.Low, QDbVariable).AccessAllowed >= QDeAccess.Change)
                End With
            Else
                lShowTab = (TypeOf iModelObject Is QDbVariable)
            End If
        End If
        Return lShowTab
    End Function

#End Region

#Region "Eventhandlers"

    ''' <summary>
    ''' Exposes this page's tab control to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return Me.oTabControl
        End Get
    End Property

    ''' <summary>
    ''' Chooses the layout by variable-type code; a code outside these five leaves the layout
    ''' exactly as ResetControls left it.
    ''' </summary>
    Private Sub ToDialogVariable(ByVal iVariable As QDbVariable)
        If Not iVariable Is Nothing Then
            Select Case iVariable.VariableType.Value
                Case "1"
                    ToDialogVariableCharacteristic(iVariable)
                Case "4"
                    ToDialogVariableFormula(iVariable)
                Case "3"
                    ToDialogVariableText(iVariable)
                Case "5"
                    ToDialogVariableHierarchy(iVariable)
                Case "2"
                    ToDialogVariableHierarchyNode(iVariable)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Type "1": most structural fields stay editable only for a new variable. The interval group
    ''' is shown, while the currency combo and the "divided by" label are hidden.
    ''' </summary>
    Private Sub ToDialogVariableCharacteristic(ByVal iVariable As QDbVariable)
        If Not iVariable Is Nothing Then
            Me.oComboVariableProcessingType.ReadOnly = Not iVariable.IsNew
            oComboVariableCharacteristic.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableRepresents.ReadOnly = Not iVariable.IsNew
            Me.oTextInputFieldLength.Visible = False
            Me.oComboReplaceObject.ReadOnly = Not iVariable.IsNew
            Me.oCheckAsBoolean.Visible = False
            Me.oDefaultInterval.Visible = True
            Me.oDefaultDimensions.ReadOnly = True
            Me.oComboCurrency.Visible = False
            Me.oLabelConstantSelection.Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Type "4": default values are edited in the single text box, and both the tree and its button
    ''' panel are hidden.
    ''' </summary>
    Private Sub ToDialogVariableFormula(ByVal iVariable As QDbVariable)
        If Not iVariable Is Nothing Then
            Me.oComboVariableProcessingType.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableCharacteristic.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableRepresents.ReadOnly = True
            Me.oTextInputFieldLength.Visible = False
            Me.oComboReplaceObject.ReadOnly = Not iVariable.IsNew
            Me.oUseStartView.Visible = False
            Me.oDefaultDefaultValues.Visible = True
            Me.oGroupDefaultValues.Visible = True
            Me.oTextBoxDefaultValue.Visible = True
            Me.oTreeDefaultValues.Visible = False
            Me.oPanelDefaultButtons.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Type "3": like the formula layout, plus a locked dimension group with the unit and currency
    ''' combos hidden.
    ''' </summary>
    Private Sub ToDialogVariableText(ByVal iVariable As QDbVariable)
        If Not iVariable Is Nothing Then
            Me.oComboVariableProcessingType.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableCharacteristic.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableRepresents.ReadOnly = True
            Me.oCheckAsBoolean.Visible = False
            Me.oComboReplaceObject.ReadOnly = Not iVariable.IsNew
            Me.oUseStartView.Visible = False
            Me.oDefaultDefaultValues.Visible = True
            Me.oGroupDefaultValues.Visible = True
            Me.oTextBoxDefaultValue.Visible = True
            Me.oTreeDefaultValues.Visible = False
            Me.oPanelDefaultButtons.Visible = False
            Me.oDefaultDimensions.ReadOnly = True
            Me.oComboUnit.Visible = False
            Me.oComboCurrency.Visible = False
            Me.oLabelConstantSelection.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Type "5": the default-value text box is hidden, so the values tree and its buttons remain.
    ''' </summary>
    Private Sub ToDialogVariableHierarchy(ByVal iVariable As QDbVariable)
        If Not iVariable Is Nothing Then
            Me.oComboVariableProcessingType.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableCharacteristic.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableRepresents.ReadOnly = True
            Me.oTextInputFieldLength.Visible = False
            Me.oComboReplaceObject.ReadOnly = Not iVariable.IsNew
            Me.oUseStartView.Visible = False
            Me.oTextBoxDefaultValue.Visible = False
            Me.oDefaultDimensions.ReadOnly = True
            Me.oComboUnit.Visible = False
            Me.oComboCurrency.Visible = False
            Me.oLabelConstantSelection.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Type "2": the replacement rule is locked, and its source, attribute, interval and offset
    ''' parts are hidden.
    ''' </summary>
    Private Sub ToDialogVariableHierarchyNode(ByVal iVariable As QDbVariable)
        If Not iVariable Is Nothing Then
            Me.oComboVariableProcessingType.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableCharacteristic.ReadOnly = Not iVariable.IsNew
            Me.oComboVariableRepresents.ReadOnly = Not iVariable.IsNew
            Me.oTextInputFieldLength.Visible = False
            Me.oComboReplaceObject.ReadOnly = Not iVariable.IsNew
            Me.oDefaultReplacementRule.ReadOnly = True
            Me.oTextReplaceSource.Visible = False
            Me.oComboReplaceAttribute.Visible = False
            Me.oCheckAsBoolean.Visible = False
            Me.oDefaultInterval.Visible = False
            Me.oDefaultOffset.Visible = False
            Me.oUseStartView.Visible = False
            Me.oTextBoxDefaultValue.Visible = False
            Me.oDefaultDimensions.ReadOnly = True
            Me.oComboUnit.Visible = False
            Me.oComboCurrency.Visible = False
            Me.oLabelConstantSelection.Visible = False
            Me.oTextInputFieldLength.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' First applies the rules for the variable type, which read the processing combo. Then, for
    ''' any type, processing "1" forces the input checkbox to unchecked. Like the layout methods,
    ''' these rules only hide, lock or set values; they rely on ResetControls to undo earlier
    ''' states.
    ''' </summary>
    Private Sub ProcessingByValueChangedHandler(ByVal iVariableType As String)
        Select Case iVariableType
            Case "1"
                ProcessingByValueChangedHandlerCharacteristic()
            Case "4"
                ProcessingByValueChangedHandlerFormula()
            Case "3"
                ProcessingByValueChangedHandlerText()
            Case "5"
                ProcessingByValueChangedHandlerHierarchy()
            Case "2"
                ProcessingByValueChangedHandlerHierarchyNode()
        End Select

        If Me.oComboVariableProcessingType.Value = "1" Then
            Me.oCheckInput.Value = CheckState.Unchecked

        End If
    End Sub

    ''' <summary>
    ''' Processing codes "3" and "4" share one block through lReplacementStepEnabled. For example,
    ''' with "4" the replacement rule and default values are locked, interval, offset and start view
    ''' are hidden, and the context-free checkbox is explicitly made editable.
    ''' </summary>
    Private Sub ProcessingByValueChangedHandlerCharacteristic()
        Dim lReplacementStepEnabled As Boolean = False

        Select Case Me.oComboVariableProcessingType.Value
            Case "5"
                Me.oDefaultReplacementRule.ReadOnly = True

                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False

                Me.oCheckContextFree.ReadOnly = True
                Me.oUseStartView.Visible = False

            Case "1"
                Me.oDefaultBaseSettings.ReadOnly = True
                Me.oDefaultPersonalization.ReadOnly = True
                Me.oCheckInput.ReadOnly = True
                Me.oCheckContextFree.ReadOnly = True
                Me.oDefaultDefaultValues.ReadOnly = True
                Me.oCheckAsBoolean.ReadOnly = True

            Case "3"
                lReplacementStepEnabled = True
            Case "4"
                lReplacementStepEnabled = True
            Case "6"
                Me.oDefaultReplacementRule.ReadOnly = True
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
                Me.oCheckContextFree.ReadOnly = True
                ' Processing "6" forces the entry-type combo to "0" and locks it.
                Me.oComboVariableIs.Value = "0"
                Me.oComboVariableIs.ReadOnly = True
                Me.oDefaultDefaultValues.ReadOnly = True
                Me.oUseStartView.Visible = False
        End Select

        If lReplacementStepEnabled Then
            Me.oDefaultReplacementRule.ReadOnly = True
            Me.oDefaultInterval.Visible = False
            Me.oDefaultOffset.Visible = False
            Me.oCheckContextFree.ReadOnly = False
            Me.oDefaultDefaultValues.ReadOnly = True
            Me.oUseStartView.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Formula variant: interval and offset are locked rather than hidden, and the
    ''' referenced-characteristic combo is locked and hidden for processing "5", "3" and "4".
    ''' </summary>
    Private Sub ProcessingByValueChangedHandlerFormula()
        Dim lReplacementStepEnabled As Boolean = False

        Select Case Me.oComboVariableProcessingType.Value
            Case "5"
                Me.oDefaultReplacementRule.ReadOnly = True
                Me.oDefaultInterval.ReadOnly = True
                Me.oDefaultOffset.ReadOnly = True
                Me.oCheckContextFree.ReadOnly = True
                Me.oComboVariableCharacteristic.ReadOnly = True
                Me.oComboVariableCharacteristic.Visible = False
            Case "1"
                Me.oDefaultBaseSettings.ReadOnly = True
                Me.oDefaultPersonalization.ReadOnly = True
                Me.oCheckInput.ReadOnly = True
                Me.oCheckContextFree.ReadOnly = True
                Me.oDefaultDefaultValues.ReadOnly = True

            Case "3"
                lReplacementStepEnabled = True
            Case "4"
                lReplacementStepEnabled = True
        End Select

        If lReplacementStepEnabled Then
            Me.oDefaultReplacementRule.ReadOnly = True
            Me.oDefaultInterval.ReadOnly = True
            Me.oDefaultOffset.ReadOnly = True
            Me.oCheckContextFree.ReadOnly = False
            Me.oDefaultDefaultValues.ReadOnly = True
            Me.oComboVariableCharacteristic.ReadOnly = True
            Me.oComboVariableCharacteristic.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Text variant: the flag starts as the Boolean default False. Processing "1" additionally
    ''' locks the dimension group and the input-length field.
    ''' </summary>
    Private Sub ProcessingByValueChangedHandlerText()
        Dim lReplacementStepEnabled As Boolean

        Select Case Me.oComboVariableProcessingType.Value
            Case "5"
                Me.oDefaultReplacementRule.ReadOnly = True
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
                Me.oCheckContextFree.ReadOnly = True
                Me.oComboVariableCharacteristic.ReadOnly = True
                Me.oComboVariableCharacteristic.Visible = False

            Case "1"
                Me.oDefaultBaseSettings.ReadOnly = True
                Me.oDefaultPersonalization.ReadOnly = True
                Me.oCheckInput.ReadOnly = True
                Me.oCheckContextFree.ReadOnly = True
                Me.oDefaultDefaultValues.ReadOnly = True
                Me.oDefaultDimensions.ReadOnly = True
                Me.oTextInputFieldLength.ReadOnly = True
            Case "3"
                lReplacementStepEnabled = True
            Case "4"
                lReplacementStepEnabled = True
        End Select

        If lReplacementStepEnabled Then
            Me.oDefaultReplacementRule.ReadOnly = True
            Me.oDefaultInterval.Visible = False
            Me.oDefaultOffset.Visible = False
            Me.oCheckContextFree.ReadOnly = False
            Me.oDefaultDefaultValues.ReadOnly = True
            Me.oComboVariableCharacteristic.ReadOnly = True
            Me.oComboVariableCharacteristic.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Hierarchy variant: only "5", "3" and "4" change anything; other processing codes leave the
    ''' reset layout.
    ''' </summary>
    Private Sub ProcessingByValueChangedHandlerHierarchy()
        Dim lReplacementStepEnabled As Boolean = False

        Select Case Me.oComboVariableProcessingType.Value
            Case "5"
                Me.oDefaultReplacementRule.ReadOnly = True
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
                Me.oCheckContextFree.ReadOnly = True
            Case "3"
                lReplacementStepEnabled = True
            Case "4"
                lReplacementStepEnabled = True
        End Select

        If lReplacementStepEnabled Then
            Me.oDefaultReplacementRule.ReadOnly = True
            Me.oDefaultInterval.Visible = False
            Me.oDefaultOffset.Visible = False
            Me.oCheckContextFree.ReadOnly = False
            Me.oDefaultDefaultValues.ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Hierarchy-node variant: like the hierarchy rules, plus the "6" case, which forces the entry
    ''' type to "0" and locks it and the default values.
    ''' </summary>
    Private Sub ProcessingByValueChangedHandlerHierarchyNode()
        Dim lReplacementStepEnabled As Boolean = False

        Select Case Me.oComboVariableProcessingType.Value
            Case "5"
                Me.oDefaultReplacementRule.ReadOnly = True
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
                Me.oCheckContextFree.ReadOnly = True

            Case "3"
                lReplacementStepEnabled = True

            Case "4"
                lReplacementStepEnabled = True

            Case "6"
                Me.oDefaultReplacementRule.ReadOnly = True
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
                Me.oCheckContextFree.ReadOnly = True
                Me.oComboVariableIs.Value = "0"
                Me.oComboVariableIs.ReadOnly = True
                Me.oDefaultDefaultValues.ReadOnly = True
        End Select

        If lReplacementStepEnabled Then
            Me.oDefaultReplacementRule.ReadOnly = True
            Me.oDefaultInterval.Visible = False
            Me.oDefaultOffset.Visible = False
            Me.oCheckContextFree.ReadOnly = False
            Me.oDefaultDefaultValues.ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' The replace-object code decides which replacement fields remain. For example, "Q" relabels
    ''' the source as Query, hides replace-with, attribute, interval and offset, and locks the base
    ''' and personalization groups, while "V" relabels the source as Variable and locks the input
    ''' checkbox. "I", "CM" and any other code hide the source field.
    ''' </summary>
    Private Sub ReplaceObjectValueChangedHandler()
        Select Case Me.oComboReplaceObject.Value
            Case "I"
                Me.oTextReplaceSource.Visible = False
                Me.oUseStartView.Visible = False
            Case "Q"
                Me.oTextReplaceSource.Text = QDgGlobal.TextPool("049", "Query")
                Me.oComboReplaceWith.Visible = False
                Me.oComboReplaceAttribute.Visible = False
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
                Me.oDefaultBaseSettings.ReadOnly = True
                Me.oDefaultPersonalization.ReadOnly = True
            Case "V"
                Me.oTextReplaceSource.Text = QDgGlobal.TextPool("161", "Variable")
                Me.oCheckInput.ReadOnly = True
                Me.oUseStartView.Visible = False
            Case "CM"
                Me.oTextReplaceSource.Visible = False
                Me.oComboReplaceWith.Visible = False
                Me.oComboReplaceAttribute.Visible = False
                Me.oUseStartView.Visible = False
                Me.oDefaultInterval.Visible = False
                Me.oDefaultOffset.Visible = False
            Case Else
                Me.oTextReplaceSource.Visible = False
                Me.oComboReplaceWith.Visible = False
                Me.oComboReplaceAttribute.Visible = False
                Me.oUseStartView.Visible = False
        End Select
    End Sub

    Private Sub ReplaceWithValueChangedHandler()
        ' Skipped for "Q" and "CM", whose replace-object rules already hid the attribute combo.
        ' Otherwise the attribute combo is shown only for replace-with "4" or "6".
        If Not oComboReplaceObject.Value = "Q" AndAlso Not oComboReplaceObject.Value = "CM" Then

            Select Case Me.oComboReplaceWith.Value
                Case "4"
                    oComboReplaceAttribute.Visible = True
                Case "6"
                    oComboReplaceAttribute.Visible = True
                Case Else
                    oComboReplaceAttribute.Visible = False

            End Select
        End If
    End Sub

    ''' <summary>
    ''' For example, "P" shows currency, unit and the "divided by" label, "W" shows only currency,
    ''' and "M" shows only unit. "D", "F" and "T" hide all three, and an unlisted value leaves them
    ''' as ResetControls set them.
    ''' </summary>
    Private Sub DimensionValueChangedHandler()
        Select Case Me.oComboDimension.Value
            Case "W"
                Me.oComboCurrency.Visible = True
                Me.oComboUnit.Visible = False
                Me.oLabelConstantSelection.Visible = False
            Case "D"
                Me.oComboCurrency.Visible = False
                Me.oComboUnit.Visible = False
                Me.oLabelConstantSelection.Visible = False
            Case "F"
                Me.oComboCurrency.Visible = False
                Me.oComboUnit.Visible = False
                Me.oLabelConstantSelection.Visible = False
            Case "P"
                Me.oComboCurrency.Visible = True
                Me.oComboUnit.Visible = True
                Me.oLabelConstantSelection.Visible = True
            Case "M"
                Me.oComboCurrency.Visible = False
                Me.oComboUnit.Visible = True
                Me.oLabelConstantSelection.Visible = False
            Case "T"
                Me.oComboCurrency.Visible = False
                Me.oComboUnit.Visible = False
                Me.oLabelConstantSelection.Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' Chooses between the default-values tree and the single text box. Type "1" with represents
    ''' "T" keeps the text box and hides the tree and buttons, while any other represents value
    ''' hides the text box. Types "4" and "3" always hide the tree, and "5" and "2" change nothing.
    ''' </summary>
    Private Sub VariableRepresentsValueChangedHandler()

        Select Case Me.oComboVariableType.Value
            Case "1"
                Select Case oComboVariableRepresents.Value
                    Case "T"
                        Me.oTreeDefaultValues.Visible = False
                        Me.oPanelDefaultButtons.Visible = False
                    Case Else
                        Me.oTextBoxDefaultValue.Visible = False
                End Select
            Case "4"
                Me.oTreeDefaultValues.Visible = False
                Me.oPanelDefaultButtons.Visible = False
            Case "3"
                Me.oTreeDefaultValues.Visible = False
                Me.oPanelDefaultButtons.Visible = False
            Case "5"
            Case "2"
        End Select
    End Sub

#End Region

#Region "validation"

    ''' <summary>
    ''' Runs on every change of the replace-source text and writes into the first view's variable,
    ''' taking a range's Low end. The name is upper-cased first. An empty name clears the query or
    ''' reference fields, and a name that cannot be resolved raises an error message through
    ''' QDbMessageManager.
    ''' </summary>
    Private Sub ReplaceSourceValidatingHandler(ByVal iSender As Object, ByVal iE As QDaEventArgs) Handles oTextReplaceSource.Changed
        Dim lName As String = oTextReplaceSource.Value.ToUpper
        Dim lComponent As String = ""
        Dim lComponentGuids As String = ""
        Dim lIsLocalMaterial As Boolean = False
        Dim lComponentType As String = ""
        Dim lActivationId As String = ""
        Dim lInfoCube As String = ""
        Dim lErrorCode As Integer
        Dim lReplacementVar As QDbVariable = Nothing
        Dim lVariableinConetxt As QDbVariable = Nothing
        If Not Me.CommandContext Is Nothing Then

            If TypeOf CommandContext.FirstView.ModelObject Is QDbVariable Then
                lVariableinConetxt = DirectCast(CommandContext.FirstView.ModelObject, QDbVariable)
            Else
                lVariableinConetxt = DirectCast(DirectCast(CommandContext.FirstView.ModelObject, QDbRange).Low, QDbVariable)
            End If
            If Not lVariableinConetxt Is Nothing Then
                If oComboReplaceObject.Value = "Q" Then
                    If lName <> "" Then
                        Dim lXRPException As Communication.BExRfcException = Nothing
                        Try
                            ' Server check of the named component; the remaining arguments are
                            ' filled by the call, and lComponentGuids is passed both as input and
                            ' as output.
                            Communication.CommunicationFactory.RZX0.rszxComponentExist(lName, lComponentGuids, True, True, True, lComponent, _
                                                                                       lComponentGuids, lIsLocalMaterial, lComponentType, _
                                                                                                          lInfoCube, lActivationId, lErrorCode)
                        Catch XRPException As Communication.BExRfcException
                            lXRPException = XRPException
                            ' The exception is kept and the code replaced, so GetServerError
                            ' receives both. The returned component data is used only when
                            ' GetServerError returns True.
                            lErrorCode = 20000
                        End Try
                        If (QDbMessageManager.GetServerError(lErrorCode, lXRPException, 1, "")) Then
                            ' The query fields are stored only for a non-local component whose
                            ' type equals the ABAP code of a query; every other result raises the
                            ' same error message.
                            If Not lIsLocalMaterial Then
                                If lComponentType = QDgEnum.ToAbap(QDeElementType.Query) Then
                                    lVariableinConetxt.QueryCompId = lName
                                    lVariableinConetxt.QueryInfoCube = lInfoCube
                                    lVariableinConetxt.QueryGenUniId = lComponentGuids
                                Else
                                    QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 10, "R9E", lName, "", "", "", False)
                                End If
                            Else
                                QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 10, "R9E", lName, "", "", "", False)

                            End If
                        End If
                    Else
                        lVariableinConetxt.QueryCompId = ""
                        lVariableinConetxt.QueryInfoCube = ""
                        lVariableinConetxt.QueryGenUniId = ""
                    End If
                ElseIf oComboReplaceObject.Value = "V" Then
                    If lName <> "" Then
                        ' Looks up the replacement variable by name with "0" as the second
                        ' argument. When found, the reference action is set to "01" and its UID
                        ' stored; otherwise both are cleared and an error is shown.
                        lReplacementVar = QDbVariable.GetVariableFromName(lName, "0")
                        If Not lReplacementVar Is Nothing Then
                            lVariableinConetxt.ReferenceAction = "01"
                            lVariableinConetxt.ReferenceUID = lReplacementVar.Uid
                        Else
                            lVariableinConetxt.ReferenceAction = ""
                            lVariableinConetxt.ReferenceUID = ""
                            QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 17, "R9E", lName, "", "", "", False)
                        End If
                    Else
                        lVariableinConetxt.ReferenceAction = ""
                        lVariableinConetxt.ReferenceUID = ""
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on validation of the personalization field. An empty name changes nothing. A found
    ''' variable sets PersonalizeFrom and the exists flag, while an unknown name only clears the
    ''' flag and keeps the previous PersonalizeFrom. Cancel is never set, so focus is never held in
    ''' the field.
    ''' </summary>
    Private Sub PersonalizationVariableValidatingHandler(ByVal iSender As Object, ByVal iE As System.ComponentModel.CancelEventArgs) Handles oTextPersonalizationVariable.Validating
        Dim lName As String = oTextPersonalizationVariable.Value.ToUpper
        Dim lVariable As QDbVariable = Nothing
        If Not Me.CommandContext Is Nothing Then
            If TypeOf CommandContext.FirstView.ModelObject Is QDbVariable Then
                lVariable = DirectCast(CommandContext.FirstView.ModelObject, QDbVariable)
            Else
                lVariable = DirectCast(DirectCast(CommandContext.FirstView.ModelObject, QDbRange).Low, QDbVariable)
            End If
            If lName <> "" Then
                If Not QDbVariable.GetVariableFromName(lName, "0") Is Nothing Then
                    lVariable.PersonalizeFrom.Value = lName
                    lVariable.ExistPersonalizationVariable = True
                Else
                    lVariable.ExistPersonalizationVariable = False
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Makes every control that ToDialog or the handlers may hide or lock visible and editable
    ''' again. The tree and the "divided by" label use Enabled instead of ReadOnly.
    ''' </summary>
    Private Sub ResetControls()
        Me.oComboVariableType.Visible = True
        Me.oComboVariableType.ReadOnly = False
        Me.oComboVariableProcessingType.Visible = True
        Me.oComboVariableProcessingType.ReadOnly = False
        Me.oComboVariableCharacteristic.Visible = True
        Me.oComboVariableCharacteristic.ReadOnly = False
        Me.oDefaultBaseSettings.Visible = True
        Me.oDefaultBaseSettings.ReadOnly = False
        Me.oComboVariableRepresents.Visible = True
        Me.oComboVariableRepresents.ReadOnly = False
        Me.oComboVariableIs.Visible = True
        Me.oComboVariableIs.ReadOnly = False
        Me.oCheckInput.Visible = True
        Me.oCheckInput.ReadOnly = False
        Me.oCheckContextFree.Visible = True
        Me.oCheckContextFree.ReadOnly = False
        Me.oTextInputFieldLength.Visible = True
        Me.oTextInputFieldLength.ReadOnly = False
        Me.oDefaultPersonalization.Visible = True
        Me.oDefaultPersonalization.ReadOnly = False
        Me.oTextPersonalizationVariable.Visible = True
        Me.oTextPersonalizationVariable.ReadOnly = False
        Me.oDefaultReplacementRule.Visible = True
        Me.oDefaultReplacementRule.ReadOnly = False
        Me.oComboReplaceObject.Visible = True
        Me.oComboReplaceObject.ReadOnly = False
        Me.oTextReplaceSource.Visible = True
        Me.oTextReplaceSource.ReadOnly = False
        Me.oComboReplaceWith.Visible = True
        Me.oComboReplaceWith.ReadOnly = False
        Me.oComboReplaceAttribute.Visible = True
        Me.oComboReplaceAttribute.ReadOnly = False
        Me.oCheckAsBoolean.Visible = True
        Me.oUseStartView.ReadOnly = False
        Me.oUseStartView.Visible = True
        Me.oCheckAsBoolean.ReadOnly = False
        Me.oDefaultInterval.Visible = True
        Me.oDefaultInterval.ReadOnly = False
        Me.oDefaultOffset.Visible = True
        Me.oDefaultOffset.ReadOnly = False
        Me.oDefaultDefaultValues.Visible = True
        Me.oDefaultDefaultValues.ReadOnly = False
        Me.oTreeDefaultValues.Visible = True
        Me.oTreeDefaultValues.Enabled = True
        Me.oPanelDefaultButtons.Visible = True
        Me.oTextBoxDefaultValue.Visible = True
        Me.oTextBoxDefaultValue.ReadOnly = False
        Me.oDefaultDimensions.Visible = True
        Me.oDefaultDimensions.ReadOnly = False
        Me.oComboDimension.Visible = True
        Me.oComboDimension.ReadOnly = False
        Me.oComboCurrency.Visible = True
        Me.oComboCurrency.ReadOnly = False
        Me.oComboUnit.Visible = True
        Me.oComboUnit.ReadOnly = False
        Me.oLabelConstantSelection.Visible = True
        Me.oLabelConstantSelection.Enabled = True
    End Sub

    'F4
    'replace source
    Private Sub mReplaceSourceF4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mReplaceSourceF4.Click
        Dim lCommandManager As QDbCommandManager
        ' The command manager for this page runs the picker. Only replace objects "V" and "Q" open
        ' a picker; other values do nothing.
        lCommandManager = QDgGlobal.CommandManager(Me)
        If Me.oComboReplaceObject.Value = "V" Then
            ' The variable picker is limited to characteristic variables of the MetaVariable
            ' characteristic, with parameter selection and no variable maintenance allowed; only a
            ' picked variable's name is written into the field.
            Dim lCommand As QDbCommandSelectVariable = CType(lCommandManager.CommandGet("SelectVariable"), QDbCommandSelectVariable)
            Dim lMetaVariable As QDmVariable = QDmMetaBase.MetaVariable
            lCommand.ParameterSelection = QDeParameterSelection.Parameter
            lCommand.Characteristic = lMetaVariable
            lCommand.VariableType = QDeVariableType.Characteristic
            lCommand.AllowVariableMaintenance = False
            lCommandManager.DoExecuteCommand(lCommand)
            If Not lCommand.SelectedVariable Is Nothing Then
                Me.oTextReplaceSource.EditText = lCommand.SelectedVariable.Name.Value
            End If
        ElseIf Me.oComboReplaceObject.Value = "Q" Then
            ' The query picker starts from the current text. Its QueryName is written back whether
            ' or not a query was chosen, so without a choice the field receives the name it
            ' started with.
            Dim lCommand As QDbCommandSelectQuery = CType(lCommandManager.CommandGet("SelectQuery"), QDbCommandSelectQuery)
            lCommand.QueryName = Me.oTextReplaceSource.Value
            lCommandManager.DoExecuteCommand(lCommand)
            Me.oTextReplaceSource.EditText = lCommand.QueryName
        End If
    End Sub

    'personalization variable
    Private Sub mPersonlizationVarF4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mPersonalizationVarF4.Click
        Dim lCommandManager As QDbCommandManager
        lCommandManager = QDgGlobal.CommandManager(Me)
        ' Same picker setup as the replace-source variable branch; the field is changed only when
        ' a variable was actually selected.
        Dim lCommand As QDbCommandSelectVariable = CType(lCommandManager.CommandGet("SelectVariable"), QDbCommandSelectVariable)
        Dim lMetaVariable As QDmVariable = QDmMetaBase.MetaVariable
        lCommand.ParameterSelection = QDeParameterSelection.Parameter
        lCommand.Characteristic = lMetaVariable
        lCommand.VariableType = QDeVariableType.Characteristic
        lCommand.AllowVariableMaintenance = False
        lCommandManager.DoExecuteCommand(lCommand)
        If Not lCommand.SelectedVariable Is Nothing Then
            Me.oTextPersonalizationVariable.EditText = lCommand.SelectedVariable.Name.Value
        End If
    End Sub

    'value set
    Private Sub mValueSetF4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mValueSetF4.Click
        ' Builds its own FilterSpace command context, holding a single drilldown view on the
        ' MetaValueSet characteristic, so the value picker lists that characteristic's values. The
        ' chosen external value is written into the default-value box only when the command
        ' reports success and a value was selected.
        Dim lCommandManager As QDbCommandManager
        lCommandManager = QDgGlobal.CommandManager(Me)

        Dim lCommand As QDbCommandSelectValue = CType(lCommandManager.CommandGet("SelectValue"), QDbCommandSelectValue)
        Dim lMetaValueSet As QDmValueSet = QDmMetaBase.MetaValueSet
        lCommand.ParameterSelection = QDeParameterSelection.Parameter
        lCommand.Characteristic = lMetaValueSet

        Dim lContext As QDbCommandContext
        ' The drilldown is displayed in the FilterSpace area, and its view becomes the only entry
        ' of the new context's view collection.
        Dim lCharDrilldown As New QDbDrilldown(lMetaValueSet, QDeAreaType.FilterSpace)
        Dim lView As IQDView
        'add drilldown to context
        Dim lCView As New QDcView("")
        lView = lCharDrilldown.ToDisplay(QDeAreaType.FilterSpace)
        lCView.Add(lView, False)
        lContext = New QDbCommandContext(QDeAreaType.FilterSpace, lCView)
        lCommand.SetCommandContext(lContext)

        lCommandManager.DoExecuteCommand(lCommand)
        If lCommand.ExecutionResult Then
            If Not lCommand.SelectedValue Is Nothing Then
                Me.oTextBoxDefaultValue.EditText = lCommand.SelectedValue.ExternalValueNC
            End If
        End If
    End Sub

End Class

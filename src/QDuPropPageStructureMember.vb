' Shows and loads a property page for structure members, cells, restricted key figures and
' calculated key figures, where one page may edit several selected elements at once. The
' constructor binds the page's buttons to commands, InitUI fills the fixed choice lists, and
' InitTexts sets every caption. ToDialog walks every view in CommandContext and collects each
' property into a QDpPropertyMulti, combining type flags across all views as it goes. It then
' loads those collections into the controls and sets visibility and read-only state from the flags
' and the server capabilities. Small handlers keep dependent fields locked or unlocked to match
' the loaded values, and DoLayout sizes the optional detail editor.
Partial Class QDuPropPageStructureMember
    Inherits QDuPropPageBase
    Implements IQDEventDispatcher


#Region "Declarations"

    ''' <summary>
    ''' The detail editor control hosted in oDetailEditorGroup, or Nothing. Only the DetailEditor
    ''' setter writes it. Its presence decides the group's visibility in InitUI, DoLayout sizes it,
    ''' and ToDialog needs it before it will unlock the disaggregation and drill-state fields.
    ''' </summary>
    Private mDetailEditor As Control
    ''' <summary>
    ''' The root node of the formula group tree that ToDialog last built. It is kept so its child
    ''' nodes can be cleared before a new root replaces it on the next load.
    ''' </summary>
    Private mRoot As QDbViewNode
    Private Shared mHiddenTabControl As New System.Windows.Forms.TabControl

#End Region

#Region "Initializations"

    ''' <summary>
    ''' The designer must create the controls before OnNew runs, because OnNew assigns commands to
    ''' buttons that only exist after InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        'Initialisierungen nach InitializeComponent() hinzufügen
        Me.OnNew()
    End Sub

    ''' <summary>
    ''' Binds the edit button and both formula group buttons to commands looked up by name in
    ''' QDbApplicationData.Commands. It is Overridable, so a derived page can bind different or
    ''' extra commands after the controls exist.
    ''' </summary>
    Protected Overridable Sub OnNew()

        'Buttons
        oButtonEdit.Command = QDbApplicationData.Commands.Item("EditElement")
        oButtonFormulaGroupUp.Command = QDbApplicationData.Commands.Item("InverseFormulaUp")
        oButtonFormulaGroupDown.Command = QDbApplicationData.Commands.Item("InverseFormulaDown")

    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Prepares the controls once, before any values are loaded. It sets the detail editor group's
    ''' visibility, enables default handling when the server supports it, refills the fixed choice
    ''' lists, and sets the presentation mode of the combo boxes.
    ''' </summary>
    Protected Overrides Sub InitUI()

        'Detaileditor
        oDetailEditorGroup.Visible = Me.mDetailEditor IsNot Nothing

        'update property descriptors if necessary
        If QDgCapabilities.IsNewPropertyDefaultValue() Then
            ' These three items get a "with default" choice only when QDgCapabilities reports
            ' support for new property default values. Otherwise they keep whatever setting they
            ' already had.
            oInputMode.WithDefault = True
            oDisaggregation.WithDefault = True
            oDefaultDisaggregationReference.WithDefault = True
        End If

        'mapping of Hidden, SignInversion and Highlight should end on the server
        oHighlight.Items.Clear()
        ' Highlight entries carry explicit keys 0 and 1. Each list is cleared before it is filled,
        ' so calling InitUI again does not duplicate entries.
        oHighlight.AddItem(0, QDgGlobal.TextPool("207", "Normal display", New String() {}))
        oHighlight.AddItem(1, QDgGlobal.TextPool("208", "Highlighted display", New String() {}))
        ' Hidden and sign-inversion entries are added without keys, so the order of these Add
        ' calls fixes each entry's position in the list.
        oHidden.Items.Clear()
        oHidden.Items.Add(QDgGlobal.TextPool("295", "Show", New String() {}))
        oHidden.Items.Add(QDgGlobal.TextPool("296", "Hide (can be shown later)", New String() {}))
        oHidden.Items.Add(QDgGlobal.TextPool("297", "Always hide", New String() {}))
        oSignInversion.Items.Clear()
        oSignInversion.Items.Add(QDgGlobal.TextPool("298", "Keep sign", New String() {}))
        oSignInversion.Items.Add(QDgGlobal.TextPool("299", "Invert sign", New String() {}))

        'TechnicalNamePresentation for Combos
        oAggregationException.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        ' Every combo on the page shows plain text rather than a technical name. The same setting
        ' is applied to each control one by one.
        oHidden.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHighlight.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oSignInversion.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oDrillState.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oDecimalPlaces.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oScalingFactor.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oCalculateDirection.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oCalculateResult.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oCalculateValues.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oFormulaCollision.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oInputMode.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        ' The technical-name field checks what the user types. ToDialog later decides whether an
        ' empty name is accepted there.
        oTechnicalName.CheckTechnicalName = True
        oDisaggregation.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oDisaggregationFunction.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        ' The base InitUI runs last, after the lists and presentation modes above are in place.
        MyBase.InitUI()
    End Sub

    ''' <summary>
    ''' Sets all tab, group, label and default-option captions. The base texts are set first, so any
    ''' caption the base also writes is overridden here.
    ''' </summary>
    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()

        'General
        oPageGeneral.Text = QDgGlobal.TextPool("300", "General", New String() {})
        ' Each caption comes from QDgGlobal.TextPool by a key, an English text and an empty
        ' argument array. Several controls share the same key, so they show the same text.
        oDescription.Text = QDgGlobal.TextPool("270", "Description", New String() {})
        oDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text", New String() {})
        oTechnicalName.Text = QDgGlobal.TextPool("269", "Technical name", New String() {})
        oDetailEditorGroup.Text = QDgGlobal.TextPool("301", "Detail editor", New String() {})

        'Presentation
        oPagePresentation.Text = QDgGlobal.TextPool("302", "Presentation", New String() {})
        oGroupDisplay.Text = QDgGlobal.TextPool("303", "Display properties", New String() {})
        oHidden.Text = QDgGlobal.TextPool("304", "Hidden", New String() {})
        oHidden.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oHighlight.Text = QDgGlobal.TextPool("305", "Highlight", New String() {})
        oHighlight.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oGroupNumbers.Text = QDgGlobal.TextPool("306", "Number properties", New String() {})
        oDecimalPlaces.Text = QDgGlobal.TextPool("307", "Precision", New String() {})
        oDecimalPlaces.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oScalingFactor.Text = QDgGlobal.TextPool("308", "Scale", New String() {})
        oScalingFactor.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oSignInversion.Text = QDgGlobal.TextPool("309", "Sign inversion", New String() {})
        oSignInversion.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})

        'Calculations
        oPageCalculation.Text = QDgGlobal.TextPool("310", "Calculations", New String() {})
        ' The long explanatory labels are plain captions too. Changing a key here changes only the
        ' text, not any behaviour of the page.
        oCalculationLabel1.Text = QDgGlobal.TextPool("311", "All settings on this page use only the displayed data for calculations.", New String() {})
        oDefaultCalculations.Text = QDgGlobal.TextPool("312", "Local calculations", New String() {})
        oCalculateResult.Text = QDgGlobal.TextPool("313", "Calculate result as...", New String() {})
        oCalculateValues.Text = QDgGlobal.TextPool("314", "Calculate values as...", New String() {})
        oCalculateDirection.Text = QDgGlobal.TextPool("315", "Calculation direction", New String() {})
        oCalculateDirection.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting", New String() {})
        oCalculateResultsAlso.Text = QDgGlobal.TextPool("316", "Use also for results", New String() {})
        oCalculateCumulated.Text = QDgGlobal.TextPool("317", "Cumulated", New String() {})

        'Unit conversions
        oPageConversion.Text = QDgGlobal.TextPool("318", "Conversions", New String() {})

        'Currency
        oDefaultCurrency.Text = QDgGlobal.TextPool("319", "Currency conversion", New String() {})
        oConversionTypeCurrency.Text = QDgGlobal.TextPool("320", "Conversion type", New String() {})
        oConversionTypeCurrency.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oConversionDateCurrency.Text = QDgGlobal.TextPool("321", "Conversion date", New String() {})
        oConversionDateCurrency.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oTargetCurrency.Text = QDgGlobal.TextPool("322", "Target currency", New String() {})
        oTargetCurrency.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})

        'Unit
        oDefaultUnit.Text = QDgGlobal.TextPool("323", "Unit conversion", New String() {})
        oConversionTypeUnit.Text = QDgGlobal.TextPool("320", "Conversion type", New String() {})
        oConversionTypeUnit.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})
        oTargetUnit.Text = QDgGlobal.TextPool("324", "Target amount", New String() {})
        oTargetUnit.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})

        'Data changes
        oPagePlanning.Text = QDgGlobal.TextPool("325", "Planning", New String() {})
        oLabelPlanning.Text = QDgGlobal.TextPool("327", "With this setting you allow or forbid the user to change data. You can allow to change the data manually or only by using a planning function. If the user finally will be able to change any data is determined by database lock and navigation state during query runtime.", New String() {})
        oInputMode.Text = QDgGlobal.TextPool("328", "Data change", New String() {})
        oInputMode.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})

        'Special
        oPageSpecial.Text = QDgGlobal.TextPool("329", "Special", New String() {})

        'Constant Selection
        oGroupConstantSelection.Text = QDgGlobal.TextPool("330", "Constant selection", New String() {})
        oLabelConstantSelection.Text = QDgGlobal.TextPool("331", "Setting this flag the structure member will become independent of any dynamic filter values. This means, this value will be constant during navigation.", New String() {})
        oConstantSelection.Text = QDgGlobal.TextPool("330", "Constant selection", New String() {})

        'Formula collision
        oGroupFormulaCollision.Text = QDgGlobal.TextPool("332", "Formula collision", New String() {})
        oLabelFormulaCollision.Text = QDgGlobal.TextPool("333", "In some cells this formula element might collide with a formula element of a concurrent structure. In such cases the concurrent formula element might be evaluated. The setting in the dropdown allows you to resolve the collision.", New String() {})
        oFormulaCollision.Text = QDgGlobal.TextPool("334", "Solve formula collision", New String() {})

        'Aggregation
        oPageAggregation.Text = QDgGlobal.TextPool("405", "Aggregation", New String() {})
        oGroupAggregation.Text = QDgGlobal.TextPool("405", "Aggregation", New String() {})
        oAggregationException.Text = QDgGlobal.TextPool("407", "Exception Aggregation", New String() {})
        oAggregationReference.Text = QDgGlobal.TextPool("408", "Reference Characteristic", New String() {})
        ' References 2 to 5 reuse the single reference caption with a number appended. Reference 1
        ' has no number here; ToDialog appends " 1" only when the extra references are shown.
        oAggregationReference2.Text = QDgGlobal.TextPool("408", "Reference Characteristic", New String() {}) + " 2"
        oAggregationReference3.Text = QDgGlobal.TextPool("408", "Reference Characteristic", New String() {}) + " 3"
        oAggregationReference4.Text = QDgGlobal.TextPool("408", "Reference Characteristic", New String() {}) + " 4"
        oAggregationReference5.Text = QDgGlobal.TextPool("408", "Reference Characteristic", New String() {}) + " 5"
        oAggregationCallLate.Text = QDgGlobal.TextPool("409", "Calculate after aggregation", New String() {})
        ' Two pooled texts are joined with vbNewLine into one two-line label under the exception
        ' aggregation field.
        oLabelAggregationException.Text = QDgGlobal.TextPool("618", "Select if you want the above list as to be considered as an exclude-list.", New String() {}) + vbNewLine + _
            QDgGlobal.TextPool("619", "The system will take all other characteristics of the InfoProvider as reference characteristics", New String() {})
        oAggregationExclude.Text = QDgGlobal.TextPool("614", "Exclude all from reference characteristics", New String() {})


        ' The calculation, currency and unit groups share one default-option caption.
        oDefaultCalculations.TextDefault = QDgGlobal.TextPool("406", "Use precalculated setting", New String() {})

        oDefaultCurrency.TextDefault = QDgGlobal.TextPool("406", "Use precalculated setting", New String() {})
        oDefaultUnit.TextDefault = QDgGlobal.TextPool("406", "Use precalculated setting", New String() {})

        'UID
        oUID.Text = QDgGlobal.TextPool("439", "UID", New String() {})

        'Last Changed
        oGroupLastChanged.Text = QDgGlobal.TextPool("440", "Last Changed On/By", New String() {})

        'Drill State
        oDrillState.Text = QDgGlobal.TextPool("564", "Drill State", New String() {})

        'Planning On Sums
        oGroupPlanningOnSums.Text = QDgGlobal.TextPool("582", "Planning On Sums", New String() {})

        'Disaggregation
        oDisaggregation.Text = QDgGlobal.TextPool("570", "Disaggregation", New String() {})
        oDisaggregation.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting", New String() {})

        'Disaggregation Reference
        oDefaultDisaggregationReference.Text = QDgGlobal.TextPool("584", "Disaggregation Reference", New String() {})
        ' These two captions are left empty, so only their values show next to the disaggregation
        ' reference group.
        oDisaggregationFunction.Text = ""
        oDisaggregationReference.Text = ""

        'Content
        oPageContent.Text = QDgGlobal.TextPool("ZTJ", "Content", New String() {})
        oSwitch.Text = QDgGlobal.TextPool("ZTK", "Switch", New String() {})
        oLabelSwitch.Text = QDgGlobal.TextPool("ZTI", "Entering a switch here makes the switch element dependent on this switch. It will only be available in the executed report if the switch is activated in the switch framework. Enter the name of the switch here.", New String() {})

        ' Calculation Hint
        oGroupInverseFormulaCalculationHint.Text = QDgGlobal.TextPool("600", "Calculation Tip", New String() {})
        ' The calculation-tip label joins two pooled sentences with a single space.
        oLabelInverseFormulaCalculationHint.Text = QDgGlobal.TextPool("603", "If the same input-ready operands are used in different formula groups, the calculation order might not be clearly defined.", New String() {}) + _
            " " + QDgGlobal.TextPool("604", "You can avoid this by setting the priority using integers. The smaller the value of the integer, the higher the priority.", New String() {})
        oInverseFormulaCalculationHint.Text = QDgGlobal.TextPool("600", "Calculation Tip", New String() {})

    End Sub
#End Region

#Region "TabControl"

    ''' <summary>
    ''' Gives the base page the tab control that holds this page's tab pages.
    ''' </summary>
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        'Get the container for the pages
        Get
            Return Me.oTabControl
        End Get
    End Property

#End Region


#Region "Dialog allgemein"

    ''' <summary>
    ''' Loads the current selection into the controls. It first gathers every property from all
    ''' views in CommandContext and works out type and capability flags. It then loads the controls
    ''' between BeginInit and EndInit and sets visibility and read-only state. Finally it marks the
    ''' page read-only if any element may not be changed, and calls the base ToDialog.
    ''' </summary>
    Protected Overrides Sub ToDialog()
        ' Becomes True as soon as one view's element is not change-granted. It stays False when
        ' there is no CommandContext.
        Dim anyNotChangeGranted As Boolean
        ' There is one QDpPropertyMulti per edited property. Each receives the value from every
        ' view, and its control later shows them through FromPropertyMulti. The handlers below
        ' treat a Value of QDgConstants.Values.Multiple as values that differ between views.
        Dim lDescriptionProperty As New QDpPropertyMulti
        Dim lTechnicalNameProperty As New QDpPropertyMulti
        Dim lConstantSelection As New QDpPropertyMulti
        Dim lFormulaCollision As New QDpPropertyMulti
        Dim lUID As New QDpPropertyMulti
        Dim lConversionTypeCurrency As New QDpPropertyMulti
        Dim lTargetCurrency As New QDpPropertyMulti
        Dim lConversionTypeUnit As New QDpPropertyMulti
        Dim lTargetUnit As New QDpPropertyMulti
        Dim lHighlight As New QDpPropertyMulti
        Dim lHidden As New QDpPropertyMulti
        Dim lScalingFactor As New QDpPropertyMulti
        Dim lDecimalPlaces As New QDpPropertyMulti
        Dim lSignInversion As New QDpPropertyMulti
        Dim lAggregationException As New QDpPropertyMulti
        Dim lAggregationReference As New QDpPropertyMulti
        Dim lAggregationReference2 As New QDpPropertyMulti
        Dim lAggregationReference3 As New QDpPropertyMulti
        Dim lAggregationReference4 As New QDpPropertyMulti
        Dim lAggregationReference5 As New QDpPropertyMulti
        Dim lAggregationCallLate As New QDpPropertyMulti
        Dim lAggregationExclude As New QDpPropertyMulti
        Dim lInputMode As New QDpPropertyMulti
        Dim lDrillState As New QDpPropertyMulti
        Dim lDisaggregation As New QDpPropertyMulti
        Dim eDisagg As QDeDisaggregationAllElements
        Dim lDisaggregationFunction As New QDpPropertyMulti
        Dim lDisaggregationReference As New QDpPropertyMulti
        ' The first view's element, if it is a QDbElement. The disaggregation reference list, the
        ' detail-editor unlock and the formula group tree all look only at this element, not at
        ' the rest of the selection.
        Dim lstructureDisaggregation As QDbElement = Nothing
        Dim lInverseFormulaCalculationHint As New QDpPropertyMulti
        Dim lLocalAggregationOnResult As New QDpPropertyMulti
        Dim lLocalAggregationOnItems As New QDpPropertyMulti
        Dim lLocalAggregationAxis As New QDpPropertyMulti
        Dim lLocalAggregationCumulated As New QDpPropertyMulti
        Dim lLocalAggregationWithSubResults As New QDpPropertyMulti

        Dim lSwitch As New QDpPropertyMulti

        ' Flags that start True are "all views" tests: each is rechecked only while it is still
        ' True, so one failing view makes it False for good. Example: a formula view followed by a
        ' selection view leaves isFormula False.
        Dim hasStructureMemberSelection As Boolean = True

        Dim isStructure As Boolean = True
        Dim isCellAtStructure As Boolean = True

        Dim isFormula As Boolean = True
        ' Flags that start False are "any view" tests. They turn True once and are never reset by
        ' later views.
        Dim isCalculatedKeyfigure As Boolean = False

        Dim isCurrency As Boolean = True
        Dim isQuantity As Boolean = True

        Dim isKeyfigure As Boolean = True

        ' These six conversion flags are ORed across views, so one conversion type that provides a
        ' target is enough to set the matching flag.
        Dim providesTargetCurrency As Boolean = False
        Dim targetCurrencyFromInfoObject As Boolean = False
        Dim targetCurrencyFromVariable As Boolean = False
        Dim providesTargetUnit As Boolean = False
        Dim targetUnitFromInfoObject As Boolean = False
        Dim targetUnitFromVariable As Boolean = False

        ' Drops to False as soon as one of the views checked inside the formula block does not
        ' allow calculating after aggregation.
        Dim allowsCallLate As Boolean = True

        Dim allowsDrillState As Boolean = True

        Dim containsLeftFormula As Boolean = False
        Dim hasUsedReferences As Boolean = False

        Dim lInverseCalculation As Boolean = False
        ' Stays True only while every view is a QDbStructureMemberFormula or a
        ' QDbStructureMemberSelection. The drill-state value is loaded only in that case.
        Dim isConstantSelectionReusable As Boolean = True

        ' Both target fields are reset to an empty EmptyValue on every call, so a marker from an
        ' earlier selection does not survive when the new selection has no target source.
        oTargetCurrency.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
        oTargetUnit.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty

        ' Without a CommandContext nothing is loaded. Only the read-only state and the base
        ' ToDialog run after this block.
        If Me.CommandContext IsNot Nothing Then

            If Me.CommandContext.FirstView IsNot Nothing AndAlso Me.CommandContext.FirstView.ModelObject IsNot Nothing AndAlso TypeOf Me.CommandContext.FirstView.ModelObject Is QDbElement Then
                lstructureDisaggregation = CType(Me.CommandContext.FirstView.ModelObject, QDbElement)
            End If

            'Gather data from all views into PropertyMultis
            Dim lView As IQDView
            Dim lObject As QDbElement

            ' Every view's ModelObject is cast to QDbElement, so CanDisplay has to reject anything
            ' else before this runs.
            For Each lView In CommandContext.Views
                lObject = CType(lView.ModelObject, QDbElement)
                'General
                anyNotChangeGranted = anyNotChangeGranted OrElse Not lObject.IsChangeGranted
                ' The description is gathered for every element type. The technical name is
                ' gathered only later, and only for a single selection.
                lDescriptionProperty.Add(lObject.Text)

                ' Constant selection is gathered only from structure-member selections and cell
                ' selections. Formula collision is gathered only from formulas.
                If TypeOf lObject Is QDbStructureMemberSelection Then
                    lConstantSelection.Add(CType(lObject, QDbStructureMemberSelection).ConstantSelection)
                ElseIf TypeOf lObject Is QDbCellSelection Then
                    lConstantSelection.Add(CType(lObject, QDbCellSelection).ConstantSelection)
                ElseIf TypeOf lObject Is QDbFormula Then
                    ' When a formula has an empty collision value, a new QDpFormulaCollision with
                    ' the same owner and Value "3" is added in its place. The element's own
                    ' property is therefore not changed just by showing it.
                    Dim fqFormulaCollision As QDpFormulaCollision = lObject.FormulaCollision
                    If lObject.FormulaCollision.Value = "" Then
                        fqFormulaCollision = New QDpFormulaCollision(lObject.FormulaCollision.pOwner)
                        fqFormulaCollision.Value = "3"
                    End If
                    lFormulaCollision.Add(fqFormulaCollision)
                End If

                ' These conversion, display, number and aggregation properties are added for every
                ' view, whatever its element type.
                lUID.Add(lObject._UID)
                lConversionTypeCurrency.Add(lObject.ConversionTypeCurrency)
                lTargetCurrency.Add(lObject.TargetCurrency)
                lConversionTypeUnit.Add(lObject.ConversionTypeUnit)
                lTargetUnit.Add(lObject.TargetUnit)
                'Display
                lHighlight.Add(lObject.Highlight)
                lHidden.Add(lObject.Hidden)
                'Numbers
                lScalingFactor.Add(lObject.ScalingFactor)
                lDecimalPlaces.Add(lObject.DecimalPlaces)
                lSignInversion.Add(lObject.SignInversion)
                'Aggregation
                lAggregationException.Add(lObject.AggregationException)
                lAggregationReference.Add(lObject.AggregationReference)
                lAggregationReference2.Add(lObject.AggregationReference2)
                lAggregationReference3.Add(lObject.AggregationReference3)
                lAggregationReference4.Add(lObject.AggregationReference4)
                lAggregationReference5.Add(lObject.AggregationReference5)
                lAggregationCallLate.Add(lObject.AggregationCallLate)
                lAggregationExclude.Add(lObject.AggregationExclude)

                'Planning
                lInputMode.Add(lObject.InputMode)

                'Disaggregation
                Dim lDisaggregationNO2Added As Boolean = False
                ' Chooses which disaggregation property this view contributes. Cell selections,
                ' cell references and selections whose AggregationType is NO2 add
                ' DisaggregationNO2. Every other view adds Disaggregation.
                If TypeOf lObject Is QDbCellSelection Then
                    If CType(lObject, QDbCellSelection).AggregationType = QDeAggregationType.NO2 Then
                        ' eDisagg is still 0 before the first view has set it. The first view
                        ' fixes the mode, and any later view of the other mode turns it into
                        ' Conflict.
                        If CInt(eDisagg) = 0 Then
                            eDisagg = QDeDisaggregationAllElements.DisaggregationNO2Only
                        End If
                        ' Once the mode is Conflict it never returns to either mode, because
                        ' Conflict fails both equality tests. Example: an NO2 selection followed
                        ' by a plain formula ends as Conflict, and the disaggregation field is
                        ' hidden.
                        If eDisagg <> QDeDisaggregationAllElements.DisaggregationNO2Only Then
                            eDisagg = QDeDisaggregationAllElements.Conflict
                        End If
                        lDisaggregation.Add(lObject.DisaggregationNO2)
                        lDisaggregationNO2Added = True
                    End If
                ElseIf TypeOf lObject Is QDbCellReference Then
                    If CType(lObject, QDbCellReference).AggregationType = QDeAggregationType.NO2 Then
                        If CInt(eDisagg) = 0 Then
                            eDisagg = QDeDisaggregationAllElements.DisaggregationNO2Only
                        End If
                        If eDisagg <> QDeDisaggregationAllElements.DisaggregationNO2Only Then
                            eDisagg = QDeDisaggregationAllElements.Conflict
                        End If
                        lDisaggregation.Add(lObject.DisaggregationNO2)
                        lDisaggregationNO2Added = True
                    End If
                ElseIf TypeOf lObject Is QDbSelection Then
                    If CType(lObject, QDbSelection).AggregationType = QDeAggregationType.NO2 Then
                        If CInt(eDisagg) = 0 Then
                            eDisagg = QDeDisaggregationAllElements.DisaggregationNO2Only
                        End If
                        If eDisagg <> QDeDisaggregationAllElements.DisaggregationNO2Only Then
                            eDisagg = QDeDisaggregationAllElements.Conflict
                        End If
                        lDisaggregation.Add(lObject.DisaggregationNO2)
                        lDisaggregationNO2Added = True
                    End If
                End If
                ' Same rule for views that did not add the NO2 property. The first such view sets
                ' NormalDisaggregation, and a mismatch yields Conflict.
                If Not lDisaggregationNO2Added Then
                    If CInt(eDisagg) = 0 Then
                        eDisagg = QDeDisaggregationAllElements.NormalDisaggregation
                    End If
                    If eDisagg <> QDeDisaggregationAllElements.NormalDisaggregation Then
                        eDisagg = QDeDisaggregationAllElements.Conflict
                    End If
                    lDisaggregation.Add(lObject.Disaggregation)
                End If
                ' The disaggregation function and reference are gathered from every view,
                ' whichever disaggregation mode applied.
                lDisaggregationFunction.Add(lObject.DisaggregationFunction)
                lDisaggregationReference.Add(lObject.DisaggregationReference)

                If TypeOf lObject Is QDbFormula Then
                    lInverseFormulaCalculationHint.Add(CType(lObject, QDbFormula).InverseFormulaCalculationHint)
                End If

                'local aggregations
                lLocalAggregationOnResult.Add(lObject.LocalAggregationOnResult)
                lLocalAggregationOnItems.Add(lObject.LocalAggregationOnItems)
                lLocalAggregationAxis.Add(lObject.LocalAggregationAxis)
                lLocalAggregationCumulated.Add(lObject.LocalAggregationCumulated)
                lLocalAggregationWithSubResults.Add(lObject.LocalAggregationWithSubResults)

                lDrillState.Add(lObject.DrillState)
                lSwitch.Add(lObject.Switch)

                ' One reusable element among the views is enough to keep the Content tab hidden
                ' further down.
                hasUsedReferences = hasUsedReferences OrElse lObject.Reusable

                ' isStructure ends True only if every view is an IQDStructureMember.
                ' isCellAtStructure ends True only if every view is an IQDCell.
                If isStructure Then
                    isStructure = TypeOf lObject Is IQDStructureMember
                End If
                If isCellAtStructure Then
                    isCellAtStructure = TypeOf lObject Is IQDCell
                End If

                ' Any inverse formula in the selection makes the description, technical name and
                ' input mode read-only and hides the Content tab.
                If TypeOf lObject Is QDbFormula Then
                    containsLeftFormula = containsLeftFormula OrElse CType(lObject, QDbFormula).IsInverse
                End If

                'formula
                If isFormula Then

                    ' The block runs while all earlier views were formulas. isFormula is updated
                    ' first, and the other checks then still run for this view, even if it has
                    ' just turned isFormula False.
                    isFormula = TypeOf lObject Is QDbFormula
                    ' isKeyfigure is narrowed only by formulas. A selection with no formulas keeps
                    ' it True.
                    isCalculatedKeyfigure = isCalculatedKeyfigure OrElse TypeOf lObject Is QDbCalculatedKeyfigure

                    If isFormula Then
                        isKeyfigure = isKeyfigure AndAlso CType(lObject, QDbFormula).IsKeyfigure
                    End If

                    ' A view checked here that is not a calculated key figure makes allowsCallLate
                    ' False.
                    If allowsCallLate Then
                        If TypeOf lObject Is QDbCalculatedKeyfigure Then

                            Dim lCalculatedKeyfigure As QDbCalculatedKeyfigure = CType(lObject, QDbCalculatedKeyfigure)

                            ' Allowed when CallLateAllowed() is True, or when it is False and the
                            ' stored value is "0". Example: CallLateAllowed() False with AbapValue
                            ' "1" makes allowsCallLate False.
                            allowsCallLate = allowsCallLate AndAlso (lCalculatedKeyfigure.CallLateAllowed() OrElse _
                                (Not lCalculatedKeyfigure.CallLateAllowed() AndAlso lCalculatedKeyfigure.AggregationCallLate.AbapValue = "0"))

                        Else
                            allowsCallLate = False
                        End If
                    End If

                End If

                'cells
                If hasStructureMemberSelection Then

                    ' The cell checks run only while every view so far is a QDbSelection. A view
                    ' with no key figure leaves the currency and quantity flags unchanged.
                    hasStructureMemberSelection = TypeOf lObject Is QDbSelection

                    If hasStructureMemberSelection Then

                        Dim lCell As QDbSelection = CType(lObject, QDbSelection)

                        If lCell.Keyfigure IsNot Nothing Then
                            If TypeOf lCell.Keyfigure Is IQDKeyfigure Then

                                Dim lKeyfigure As IQDKeyfigure = CType(lCell.Keyfigure, IQDKeyfigure)

                                If isCurrency Then
                                    ' A key figure keeps currency conversion possible only if its
                                    ' type is Unit or UnitOrQuantity. It keeps quantity conversion
                                    ' possible only if its type is Quantity or UnitOrQuantity.
                                    isCurrency = (lKeyfigure.KeyFigureType = QDeKeyFigureType.Unit OrElse lKeyfigure.KeyFigureType = QDeKeyFigureType.UnitOrQuantity)
                                End If
                                If isQuantity Then
                                    isQuantity = (lKeyfigure.KeyFigureType = QDeKeyFigureType.Quantity OrElse lKeyfigure.KeyFigureType = QDeKeyFigureType.UnitOrQuantity)
                                End If

                            ElseIf TypeOf lCell.Keyfigure Is QDbCalculatedKeyfigure Then

                                ' A calculated key figure sets both flags True, whatever earlier
                                ' views decided. Any other key figure object sets both to False.
                                isCurrency = True
                                isQuantity = True

                            Else

                                'restricted key figure
                                isCurrency = False
                                isQuantity = False

                            End If
                        End If

                    End If

                End If

                ' Each conversion flag copies the current view's value only while it is still
                ' False. This makes it an OR across views.
                If Not providesTargetCurrency Then
                    providesTargetCurrency = lObject.ConversionTypeCurrency.ProvidesTargetCurrency
                End If

                If Not targetCurrencyFromInfoObject Then
                    targetCurrencyFromInfoObject = lObject.ConversionTypeCurrency.TargetCurrencyFromInfoObject
                End If

                If Not targetCurrencyFromVariable Then
                    targetCurrencyFromVariable = lObject.ConversionTypeCurrency.TargetCurrencyFromVariable
                End If

                If Not providesTargetUnit Then
                    providesTargetUnit = lObject.ConversionTypeUnit.ProvidesTargetUnit
                End If

                If Not targetUnitFromInfoObject Then
                    targetUnitFromInfoObject = lObject.ConversionTypeUnit.TargetUnitFromInfoObject
                End If

                If Not targetUnitFromVariable Then
                    targetUnitFromVariable = lObject.ConversionTypeUnit.TargetUnitFromVariable
                End If

                ' Narrows the drill-state condition to structure-member formulas and selections.
                If isConstantSelectionReusable Then
                    isConstantSelectionReusable = TypeOf lObject Is QDbStructureMemberFormula OrElse TypeOf lObject Is QDbStructureMemberSelection
                End If

                ' Drill state stays editable only while every view has at least one entry in Deps.
                If allowsDrillState Then
                    allowsDrillState = lView.Deps.Count > 0
                End If

            Next

            ' A target taken from the InfoObject wins over one taken from a variable. If neither
            ' applies, EmptyValue stays Empty from the reset at the top.
            If targetCurrencyFromInfoObject Then
                oTargetCurrency.EmptyValue = QDuPropItemBase.QDeEmptyValue.FromInfoObject
            ElseIf targetCurrencyFromVariable Then
                oTargetCurrency.EmptyValue = QDuPropItemBase.QDeEmptyValue.FromVariable
            End If

            If targetUnitFromInfoObject Then
                oTargetUnit.EmptyValue = QDuPropItemBase.QDeEmptyValue.FromInfoObject
            ElseIf targetUnitFromVariable Then
                oTargetUnit.EmptyValue = QDuPropItemBase.QDeEmptyValue.FromVariable
            End If

            'Inhibit Databinding (VS2005SP1 Fix)
            BeginInit()

            'Get name and set checkbox
            If CommandContext.ViewsCount = 1 Then
                ' A technical name is shown only for a single selected element, and never for a
                ' cell.
                lView = CommandContext.FirstView
                lObject = CType(lView.ModelObject, QDbElement)
                If TypeOf lObject Is IQDCell Then
                    WithTechnicalName = False
                Else
                    ' Structure members show their MapName; every other element shows its Name.
                    If TypeOf lObject Is IQDStructureMember Then
                        lTechnicalNameProperty.Add(lObject.MapName)
                    Else
                        lTechnicalNameProperty.Add(lObject.Name)
                    End If
                    oTechnicalName.FromPropertyMulti(lTechnicalNameProperty)
                    WithTechnicalName = True
                End If
            Else
                ' With several views the technical-name field is hidden, and further down it is
                ' also cleared and made read-only.
                WithTechnicalName = False
            End If

            'General
            oDescription.FromPropertyMulti(lDescriptionProperty)
            ' An inverse formula anywhere in the selection locks the description.
            oDescription.ReadOnly = containsLeftFormula
            If CommandContext.Views.Count = 1 Then
                lView = CommandContext.FirstView
                lObject = CType(lView.ModelObject, QDbElement)
                ' A structure member's name may be left empty and is locked only by an inverse
                ' formula. Any other element's name is editable only while the element IsNew, and
                ' it may not be empty.
                If isStructure Then
                    oTechnicalName.ReadOnly = containsLeftFormula
                    oTechnicalName.mEmptyTechnicalNameAllowed = True
                Else
                    oTechnicalName.ReadOnly = Not lObject.IsNew()
                    oTechnicalName.mEmptyTechnicalNameAllowed = False
                End If
                ' The last-changed group appears only for a reusable element, and not when the
                ' page sits inside a QDfEditElement form.
                oLastChanged.Text = lObject.Description(QDeDescriptionType.LastChanged)
                'Last Changed on reusable elements only
                oGroupLastChanged.Visible = lObject.Reusable AndAlso TypeOf Me.ParentForm IsNot QDfEditElement
            Else
                oTechnicalName.EditText = ""
                oTechnicalName.ReadOnly = True
            End If

            'Constant Selection
            If hasStructureMemberSelection Then
                ' Constant selection is loaded only when every view is a QDbSelection. Otherwise
                ' the control keeps its previous content.
                oConstantSelection.FromPropertyMulti(lConstantSelection)
            End If

            'FormulaCollision
            If isFormula Then
                'restore DataProvider
                oFormulaCollision.DataProvider = QDmMetaBase.MetaFormulaCollision
                ' Each combo gets its DataProvider before FromPropertyMulti, so the value is
                ' loaded into a control that already has its list source.
                oFormulaCollision.FromPropertyMulti(lFormulaCollision)
            End If

            'UID
            oUID.FromPropertyMulti(lUID)

            'Conversions
            oConversionTypeCurrency.DataProvider = QDmMetaBase.MetaTranslationTypeCurrency
            oTargetCurrency.DataProvider = QDmMetaBase.MetaCurrency
            oConversionTypeCurrency.FromPropertyMulti(lConversionTypeCurrency)
            oTargetCurrency.FromPropertyMulti(lTargetCurrency)

            oConversionTypeUnit.DataProvider = QDmMetaBase.MetaTranslationTypeUnit
            oTargetUnit.DataProvider = QDmMetaBase.MetaUnit
            oConversionTypeUnit.FromPropertyMulti(lConversionTypeUnit)
            oTargetUnit.FromPropertyMulti(lTargetUnit)

            'Display
            oHidden.DataProvider = QDmMetaBase.MetaHidden
            oScalingFactor.DataProvider = QDmMetaBase.MetaScalingFactor
            oDecimalPlaces.DataProvider = QDmMetaBase.MetaDecimalPlaces
            oDrillState.DataProvider = QDmMetaBase.MetaDrillState
            oScalingFactor.FromPropertyMulti(lScalingFactor)
            oDecimalPlaces.FromPropertyMulti(lDecimalPlaces)
            oSignInversion.FromPropertyMulti(lSignInversion)
            oHighlight.FromPropertyMulti(lHighlight)
            oHidden.FromPropertyMulti(lHidden)
            ' Drill state is loaded only when the server supports it and every view is a
            ' structure-member formula or selection.
            If QDgCapabilities.IsDrillState() Then
                If isConstantSelectionReusable Then
                    oDrillState.FromPropertyMulti(lDrillState)
                End If
            End If

            'Aggregation
            oAggregationException.DataProvider = QDmMetaBase.MetaAggregationException
            ' All five reference fields share one characteristic list that includes an empty
            ' value.
            oAggregationReference.DataProvider = QDmMetaBase.MetaCharacteristicWithEmptyValue
            oAggregationReference2.DataProvider = QDmMetaBase.MetaCharacteristicWithEmptyValue
            oAggregationReference3.DataProvider = QDmMetaBase.MetaCharacteristicWithEmptyValue
            oAggregationReference4.DataProvider = QDmMetaBase.MetaCharacteristicWithEmptyValue
            oAggregationReference5.DataProvider = QDmMetaBase.MetaCharacteristicWithEmptyValue
            oAggregationException.FromPropertyMulti(lAggregationException)
            oAggregationReference.FromPropertyMulti(lAggregationReference)
            oAggregationReference2.FromPropertyMulti(lAggregationReference2)
            oAggregationReference3.FromPropertyMulti(lAggregationReference3)
            oAggregationReference4.FromPropertyMulti(lAggregationReference4)
            oAggregationReference5.FromPropertyMulti(lAggregationReference5)
            oAggregationCallLate.FromPropertyMulti(lAggregationCallLate)
            oAggregationExclude.FromPropertyMulti(lAggregationExclude)


            ' Whether more than one reference characteristic is offered depends on the exception
            ' aggregation value just loaded.
            Dim lShowMultiple As Boolean = QDpAggregationException.IsMultiFAGGRAllow(oAggregationException.Value)

            ' The exclude option, its label and references 2 to 5 appear only when the server
            ' supports multiple references and the loaded exception allows them.
            oAggregationExclude.Visible = If(QDgCapabilities.IsMultiFAGGR(), lShowMultiple, False)
            oLabelAggregationException.Visible = If(QDgCapabilities.IsMultiFAGGR(), lShowMultiple, False)

            ' The caption is reset before " 1" is appended, so repeated loads do not grow it to
            ' "Reference Characteristic 1 1".
            oAggregationReference.Text = QDgGlobal.TextPool("408", "Reference Characteristic", New String() {})
            If QDgCapabilities.IsMultiFAGGR() Then
                If lShowMultiple Then
                    oAggregationReference.Text &= " 1"
                End If
            End If

            oAggregationReference2.Visible = If(QDgCapabilities.IsMultiFAGGR(), lShowMultiple, False)
            oAggregationReference3.Visible = If(QDgCapabilities.IsMultiFAGGR(), lShowMultiple, False)
            oAggregationReference4.Visible = If(QDgCapabilities.IsMultiFAGGR(), lShowMultiple, False)
            oAggregationReference5.Visible = If(QDgCapabilities.IsMultiFAGGR(), lShowMultiple, False)

            ' Locks or unlocks the reference fields to match the exception value just loaded, on
            ' every call.
            AggregationExceptionValueChangedHandler(Nothing, QDaEventArgs.Empty)

            'Planning
            If isFormula Then
                ' Formulas use their own input-mode list; all other selections use the general
                ' one.
                oInputMode.DataProvider = QDmMetaBase.MetaInputModeFormula
            Else
                oInputMode.DataProvider = QDmMetaBase.MetaInputMode
            End If
            oInputMode.FromPropertyMulti(lInputMode)

            ' NO2-only selections get the NO2 disaggregation list and mixed selections hide the
            ' field. The collected values are loaded in every case.
            Select Case eDisagg
                Case QDeDisaggregationAllElements.NormalDisaggregation
                    oDisaggregation.DataProvider = QDmMetaBase.MetaDisaggregation
                    oDisaggregation.Visible = True
                Case QDeDisaggregationAllElements.DisaggregationNO2Only
                    oDisaggregation.DataProvider = QDmMetaBase.MetaDisaggregationNO2
                    oDisaggregation.Visible = True
                Case Else
                    oDisaggregation.Visible = False
            End Select

            oDisaggregation.FromPropertyMulti(lDisaggregation)

            oDisaggregationFunction.DataProvider = QDmMetaBase.MetaDisaggregationFunction
            oDisaggregationFunction.FromPropertyMulti(lDisaggregationFunction)

            ' The disaggregation reference list is built from the parent structure of the first
            ' view's element. It is filled only when that element is a structure member.
            If lstructureDisaggregation IsNot Nothing AndAlso TypeOf lstructureDisaggregation Is IQDStructureMember Then
                QDmMetaBase.MetaStructure.Structure = DirectCast(lstructureDisaggregation, IQDStructureMember).ParentStructure
                oDisaggregationReference.DataProvider = QDmMetaBase.MetaStructure
                oDisaggregationReference.FromPropertyMulti(lDisaggregationReference)
            End If

            ' local aggregations
            oCalculateResult.DataProvider = QDmMetaBase.MetaLocalAggregationOnResult
            oCalculateValues.DataProvider = QDmMetaBase.MetaLocalAggregationOnItems
            oCalculateDirection.DataProvider = QDmMetaBase.MetaLocalAggregationAxis
            oCalculateResult.FromPropertyMulti(lLocalAggregationOnResult)
            oCalculateValues.FromPropertyMulti(lLocalAggregationOnItems)
            oCalculateDirection.FromPropertyMulti(lLocalAggregationAxis)
            oCalculateResultsAlso.FromPropertyMulti(lLocalAggregationWithSubResults)
            oCalculateCumulated.FromPropertyMulti(lLocalAggregationCumulated)

            'Adjust availability
            oGroupFormulaCollision.Visible = (isFormula AndAlso isStructure)
            ' Constant selection is offered only when every view is a selection and either all are
            ' structure members or all are cells.
            oGroupConstantSelection.Visible = (hasStructureMemberSelection AndAlso isStructure) OrElse (hasStructureMemberSelection AndAlso isCellAtStructure)

            oAggregationCallLate.Visible = allowsCallLate

            oGroupAggregation.ReadOnly = Not isFormula    'aggregation on formula must be activate explicit

            oDefaultUnit.Visible = QDgCapabilities.IsUnitConversion()

            ' Selections unlock currency and unit conversion according to their key figure types.
            ' Formulas that are neither structure members nor cells unlock both. Everything else
            ' locks both.
            If hasStructureMemberSelection Then
                oDefaultCurrency.ReadOnly = Not isCurrency
                oDefaultUnit.ReadOnly = Not isQuantity
            ElseIf isFormula AndAlso Not isStructure AndAlso Not isCellAtStructure Then
                oDefaultCurrency.ReadOnly = False
                oDefaultUnit.ReadOnly = False
            Else
                oDefaultCurrency.ReadOnly = True
                oDefaultUnit.ReadOnly = True
            End If

            ' A target field is locked when some view's conversion type already provides the
            ' target.
            oTargetCurrency.ReadOnly = providesTargetCurrency
            oTargetUnit.ReadOnly = providesTargetUnit

            ' The read-only rules for drill state and the disaggregation fields are applied in
            ' order, and a later step can undo an earlier one. The server capability checks near
            ' the end run last, so they win.
            oDrillState.ReadOnly = Not allowsDrillState

            ' The handler runs a second time with the control as sender, but only on the page's
            ' first load. After that the page is marked as initialized.
            If Not Me.pPropPageInitialized Then
                'On first pass disable by aggregationException
                AggregationExceptionValueChangedHandler(oAggregationException, QDaEventArgs.Empty)
                Me.PropPageInitializedSet()
            End If

            'Last line: enable databinding
            oDescription.Multiline = True

            ' Input is assumed allowed and the switch hidden unless the command manager,
            ' application data, InfoProvider and query are all present to say otherwise.
            Dim commandManager As QDbCommandManager = Nothing
            Dim appData As QDbApplicationData = Nothing
            Dim infoProvider As QDbInfoProvider = Nothing
            Dim inputAllowed As Boolean = True
            Dim query As QDbQuery = Nothing
            Dim isSwitchVisible As Boolean = False
            commandManager = QDgGlobal.CommandManager(Me)
            If commandManager IsNot Nothing Then
                appData = commandManager.ApplicationData
                If appData IsNot Nothing Then
                    infoProvider = appData.InfoProvider
                    If infoProvider IsNot Nothing Then
                        inputAllowed = infoProvider.InputAllowed
                    End If
                    query = appData.Query
                    If query IsNot Nothing Then
                        isSwitchVisible = query.WithSwitch(True)
                    End If
                End If
            End If

            ' True when all views are formulas and the server lacks inverse-formula support.
            Dim inverseFormula As Boolean = isFormula AndAlso Not QDgCapabilities.IsInverseFormula()

            ' Input mode is locked when input is not allowed, when an inverse formula is selected,
            ' when formulas are not available on the server, when a formula is not a key figure,
            ' or when a calculated key figure is selected.
            oLabelPlanning.Enabled = inputAllowed AndAlso Not inverseFormula AndAlso isKeyfigure
            oInputMode.ReadOnly = Not inputAllowed OrElse containsLeftFormula OrElse inverseFormula OrElse Not isKeyfigure OrElse isCalculatedKeyfigure

            If isFormula Then
                oInverseFormulaCalculationHint.FromPropertyMulti(lInverseFormulaCalculationHint)
            End If

            ' With a detail editor present, the disaggregation and drill-state fields are unlocked
            ' when the first element is not a cell, or when it is a cell and the whole selection
            ' is NO2-only.
            If lstructureDisaggregation IsNot Nothing Then
                If Not Me.mDetailEditor Is Nothing AndAlso (Not TypeOf lstructureDisaggregation Is IQDCell OrElse (TypeOf lstructureDisaggregation Is IQDCell AndAlso eDisagg = QDeDisaggregationAllElements.DisaggregationNO2Only)) Then
                    oDisaggregation.ReadOnly = False
                    oDisaggregationFunction.ReadOnly = False
                    oDisaggregationReference.ReadOnly = False
                    oDrillState.ReadOnly = False
                End If
            End If

            ' The dependent-field handlers run after all values are loaded so the locks match
            ' them. The cumulated check runs after the values check because it can only unlock
            ' fields the values check locked.
            CalculateValuesValueChangedHandler()
            CalculateCumulatedCheckedChangedHandler()
            ' These handlers read the collected QDpPropertyMulti values, not the controls.
            InputModeChangedHandler(lInputMode)
            DisaggregationChangedHandler(lDisaggregation)
            DisaggregationValueChangedHandler(lDisaggregationFunction)

            ' A cell outside NO2-only mode is locked again when the server lacks NO2
            ' disaggregation. This undoes the detail-editor unlock above.
            If lstructureDisaggregation IsNot Nothing AndAlso TypeOf lstructureDisaggregation Is IQDCell AndAlso Not eDisagg = QDeDisaggregationAllElements.DisaggregationNO2Only Then
                If Not QDgCapabilities.IsDisaggregationNO2() Then
                    oDisaggregation.ReadOnly = True
                    oDisaggregationFunction.ReadOnly = True
                    oDisaggregationReference.ReadOnly = True
                    oDrillState.ReadOnly = True
                End If
            End If

            ' Missing server support locks the field and marks it as an incompatible server, after
            ' all earlier unlocks.
            If Not QDgCapabilities.IsDrillState() Then
                oDrillState.ReadOnly = True
                oDrillState.SetIncompatibleServer()
            End If
            If Not QDgCapabilities.IsDisaggregation() Then
                oDisaggregation.ReadOnly = True
                oDisaggregationFunction.ReadOnly = True
                oDisaggregationReference.ReadOnly = True

                oDisaggregation.SetIncompatibleServer()
                oDisaggregationFunction.SetIncompatibleServer()
                oDisaggregationReference.SetIncompatibleServer()
            End If

            ' The planning-on-sums group shows by default. It is hidden for any formula when
            ' inverse formulas are supported, and the formula group tree appears only for a
            ' non-inverse formula.
            Dim lShowPlanningOnSums As Boolean = True
            Dim lIsFormula As Boolean = False

            If QDgCapabilities.IsInverseFormula() AndAlso Not lstructureDisaggregation Is Nothing AndAlso TypeOf lstructureDisaggregation Is QDbFormula Then
                Dim lFormula = DirectCast(lstructureDisaggregation, QDbFormula)
                lShowPlanningOnSums = False
                If Not lFormula.IsInverse Then
                    lIsFormula = True

                    Dim lCurrentFormulaGroup = Me.oTreeFormulaGroup.SelectedNode
                    '[MEMR09]  Measures for the Central Memory
                    QDdEventDispatcher.SuppressDispath()
                    ' The tree is built from the formula's ToDisplay under a FormulaGroup display
                    ' context whose ViewKeyExtension is this page's _Instance. Event dispatch is
                    ' suppressed while the tree is rebuilt.
                    Dim lDisplayContext = New QDbDisplayContext(QDeAreaType.FormulaGroup)
                    lDisplayContext.ViewKeyExtension = Me._Instance
                    ' The previous root's nodes are cleared before the new root replaces it.
                    If Not Me.mRoot Is Nothing Then
                        Me.mRoot.Nodes.Clear()
                    End If
                    Me.mRoot = CType(lFormula.ToDisplay(lDisplayContext), QDbViewNode)
                    Me.oTreeFormulaGroup.Root = Me.mRoot
                    '[MEMR09]  Measures for the Central Memory
                    QDdEventDispatcher.EnableDispatch()

                End If
            End If

            oSwitch.FromPropertyMulti(lSwitch)

            ' The Content tab appears only when switches are visible, through the capability or
            ' the query, and the selection has no reusable element and no inverse formula. The
            ' Contains checks make adding and removing the tab safe to repeat.
            If QDgCapabilities.IsSwitchVisible() OrElse isSwitchVisible Then
                If Not hasUsedReferences AndAlso Not containsLeftFormula Then
                    If Not oTabControl.TabPages.Contains(oPageContent) Then
                        oTabControl.TabPages.Add(oPageContent)
                    End If
                Else
                    If oTabControl.TabPages.Contains(oPageContent) Then
                        oTabControl.TabPages.Remove(oPageContent)
                    End If
                End If
            Else
                If oTabControl.TabPages.Contains(oPageContent) Then
                    oTabControl.TabPages.Remove(oPageContent)
                End If
            End If

            oGroupPlanningOnSums.Visible = lShowPlanningOnSums
            oDefaultGroupFormulaGroup.Visible = lIsFormula
            ' The calculation tip needs the formula group tree and the second inverse-formula
            ' capability. With a query, it also needs the query's InputModeCalculationHint.
            ' Example: with no query, it follows lIsFormula and the capability alone.
            lInverseCalculation = lIsFormula AndAlso QDgCapabilities.IsInverseFormulaV2()
            If query IsNot Nothing Then
                If lInverseCalculation Then
                    lInverseCalculation = query.InputModeCalculationHint.Value
                End If
            End If
            oGroupInverseFormulaCalculationHint.Visible = lInverseCalculation
            ' The edit buttons show only when the page has no parent form or its parent is
            ' QDfMain.
            oPanelEditButton.Visible = (Me.ParentForm Is Nothing OrElse (TypeOf Me.ParentForm Is QDfMain))

            EndInit()

        End If

        ' This runs even when there is no CommandContext; with no views, the page is not
        ' read-only.
        Me.ReadOnly = anyNotChangeGranted

        MyBase.ToDialog()
    End Sub

    ''' <summary>
    ''' Whatever value is assigned, it is stored as Text. Only for a debug user and a value that is
    ''' neither 0 nor Nil does it become UID. The stored mode is also passed to the formula group
    ''' tree.
    ''' </summary>
    Public Overrides Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            Dim lTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Text
            If QDgDebug.IsDebugUser() AndAlso CInt(Value) <> 0 AndAlso Value <> QDeTechnicalNamePresentation.Nil Then
                lTechnicalNamePresentation = QDeTechnicalNamePresentation.UID
            End If
            mTechnicalNamePresentation = lTechnicalNamePresentation
            oTreeFormulaGroup.TechnicalNamePresentation = lTechnicalNamePresentation
        End Set

    End Property

    ''' <summary>
    ''' Reads and sets the visibility of the technical-name field; ToDialog uses it to hide the
    ''' field for cells and multiple selections.
    ''' </summary>
    Public Property WithTechnicalName() As Boolean
        Get
            Return oTechnicalName.Visible
        End Get
        Set(ByVal value As Boolean)
            oTechnicalName.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' The base class must accept the object first. The page then takes only structure members,
    ''' cells, restricted key figures and calculated key figures.
    ''' </summary>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean

        If MyBase.CanDisplay(iModelObject) Then
            Return TypeOf iModelObject Is IQDStructureMember OrElse _
               TypeOf iModelObject Is IQDCell OrElse _
               TypeOf iModelObject Is QDbRestrictedKeyfigure OrElse _
               TypeOf iModelObject Is QDbCalculatedKeyfigure
        End If
        Return False
    End Function

#Region "Aggregation"

    ''' <summary>
    ''' The arguments are ignored. An empty exception aggregation locks all five reference fields
    ''' and the exclude option and turns on QDpAggregationReference.ShowEmpty. Any other value
    ''' unlocks them and turns it off.
    ''' </summary>
    Private Sub AggregationExceptionValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs)
        If oAggregationException.Value = "" Then
            oAggregationReference.ReadOnly = True
            oAggregationReference2.ReadOnly = True
            oAggregationReference3.ReadOnly = True
            oAggregationReference4.ReadOnly = True
            oAggregationReference5.ReadOnly = True
            oAggregationExclude.ReadOnly = True
            ' ShowEmpty is set through the type name, not through one of this page's controls.
            QDpAggregationReference.ShowEmpty = True
        Else
            oAggregationReference.ReadOnly = False
            oAggregationReference2.ReadOnly = False
            oAggregationReference3.ReadOnly = False
            oAggregationReference4.ReadOnly = False
            oAggregationReference5.ReadOnly = False
            oAggregationExclude.ReadOnly = False
            QDpAggregationReference.ShowEmpty = False
        End If
    End Sub

#End Region

#Region "Calculations"

    ''' <summary>
    ''' An empty "values" setting unlocks only the cumulated option. "S" or "O" lock cumulated and
    ''' unlock direction and results-also. Any other value, including a mixed one, unlocks all
    ''' three.
    ''' </summary>
    Private Sub CalculateValuesValueChangedHandler()
        If oCalculateValues.Value = "" Then
            oCalculateCumulated.ReadOnly = False
            oCalculateResultsAlso.ReadOnly = True
            oCalculateDirection.ReadOnly = True
        ElseIf oCalculateValues.Value = "S" OrElse oCalculateValues.Value = "O" Then
            oCalculateCumulated.ReadOnly = True
            oCalculateResultsAlso.ReadOnly = False
            oCalculateDirection.ReadOnly = False
        Else
            oCalculateCumulated.ReadOnly = False
            oCalculateResultsAlso.ReadOnly = False
            oCalculateDirection.ReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' This handler can only unlock fields. With an empty "values" setting and a cumulated box that
    ''' is checked and not mixed, it unlocks direction and results-also. Example: values "" with
    ''' cumulated checked leaves both editable.
    ''' </summary>
    Private Sub CalculateCumulatedCheckedChangedHandler()
        If oCalculateValues.Value = "" AndAlso Not QDgConstants.Values.IsMultiple(CType(oCalculateCumulated, QDuPropItemBase).Value) Then
            If oCalculateCumulated.Value = CheckState.Checked Then
                oCalculateDirection.ReadOnly = False
                oCalculateResultsAlso.ReadOnly = False
            End If
        End If
    End Sub

#End Region

#Region "Planning"

    ''' <summary>
    ''' The planning-on-sums group is enabled only when every view has the input mode "U". A missing
    ''' or mixed value disables it.
    ''' </summary>
    Private Sub InputModeChangedHandler(ByVal iInputMode As QDpPropertyMulti)
        If iInputMode.Value Is Nothing OrElse iInputMode.Value Is QDgConstants.Values.Multiple Then
            'Disable Planning On Sums
            oGroupPlanningOnSums.Enabled = False
            Return
        End If
        If iInputMode.Value.ToString() = "U" Then 'From Value
            'Enable Planning On Sums
            oGroupPlanningOnSums.Enabled = True
        Else
            'Disable Planning On Sums
            oGroupPlanningOnSums.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The reference properties stay locked for missing or mixed values, for the value "0", and
    ''' whenever the collection holds the NO2 disaggregation property. They are unlocked otherwise.
    ''' </summary>
    Private Sub DisaggregationChangedHandler(ByVal iDisaggregation As QDpPropertyMulti)
        If iDisaggregation.Value Is Nothing OrElse iDisaggregation.Value Is QDgConstants.Values.Multiple Then
            'Disable Reference Properties
            oDefaultDisaggregationReference.ReadOnly = True
            Return
        End If
        If iDisaggregation.Value.ToString() = "0" OrElse iDisaggregation.Name = "DisaggregationNO2" Then
            'Disable Reference Properties
            oDefaultDisaggregationReference.ReadOnly = True
            Return
        Else
            'Enable Reference Properties
            oDefaultDisaggregationReference.ReadOnly = False
        End If
    End Sub

    ''' <summary>
    ''' The disaggregation reference is editable only when every view's function is "FOLLOWING". A
    ''' missing or mixed value locks it.
    ''' </summary>
    Private Sub DisaggregationValueChangedHandler(ByVal iDisaggregationFunction As QDpPropertyMulti)
        If iDisaggregationFunction.Value Is Nothing OrElse iDisaggregationFunction.Value Is QDgConstants.Values.Multiple Then
            oDisaggregationReference.ReadOnly = True
            Return
        End If
        If iDisaggregationFunction.Value.ToString() = "FOLLOWING" Then 'From Value
            oDisaggregationReference.ReadOnly = False
        Else
            oDisaggregationReference.ReadOnly = True
        End If
    End Sub

#End Region

#Region "Detaileditor"

    ''' <summary>
    ''' The value must be a Control, because the setter casts it to one. Reading returns the stored
    ''' control cast back to IQDControl.
    ''' </summary>
    Public Property DetailEditor() As IQDControl
        Get
            Return CType(CObj(mDetailEditor), IQDControl)
        End Get
        Set(ByVal Value As IQDControl)
            Dim lOldDetailEditor As Control = Me.mDetailEditor
            Dim lDetailEditor As Control = CType(Value, Control)
            ' Nothing removes the old editor and hides the group. A new editor replaces the old
            ' one and shows the group. Assigning the same editor again changes nothing but the
            ' field.
            If Value Is Nothing Then
                If Me.mDetailEditor IsNot Nothing Then
                    oDetailEditorGroup.Controls.Remove(lOldDetailEditor)
                End If
                oDetailEditorGroup.Visible = False
            ElseIf Value IsNot Me.mDetailEditor Then
                oDetailEditorGroup.Controls.Remove(lOldDetailEditor)
                oDetailEditorGroup.Visible = True
                oDetailEditorGroup.Controls.Add(lDetailEditor)
                lDetailEditor.Visible = True
                ' The editor is placed at 1,1 here; DoLayout later moves it to 3,18 and sizes it
                ' to the group.
                lDetailEditor.Left = 1
                lDetailEditor.Top = 1
            End If
            ' The field is always written last, so the checks above compare the value against the
            ' previous editor.
            Me.mDetailEditor = lDetailEditor
        End Set
    End Property

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Exposes the page's own dispatcher to anything working through IQDEventDispatcher.
    ''' </summary>
    Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            Return Me.oEventDispatcher
        End Get
    End Property


#Region "Layout"

    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(e)
        ' The layout is redone after the base layout, and also when the General page lays out, so
        ' the editor follows size changes of either.
        DoLayout()
    End Sub

    ''' <summary>
    ''' Fills the rest of the General page with the detail editor group, leaving a 5-pixel margin at
    ''' the bottom. Inside, the editor sits 18 pixels down, 20 pixels shorter than the group.
    ''' Example: page client height 400 and group top 120 give a group height of 275 and an editor
    ''' height of 255.
    ''' </summary>
    Private Sub DoLayout()
        'Size und Lage korrigieren
        If oDetailEditorGroup.Visible Then
            Dim lTotalHeight As Integer = oPageGeneral.ClientRectangle.Height - oDetailEditorGroup.Top - 5
            oDetailEditorGroup.Height = lTotalHeight
            oDetailEditorGroup.LayoutDirection = QDeLayoutDirection.None
            If Me.mDetailEditor IsNot Nothing Then
                Me.mDetailEditor.Height = lTotalHeight - 20
                Me.mDetailEditor.Width = oDetailEditorGroup.ClientRectangle.Width - 5
                Me.mDetailEditor.Top = 18
                Me.mDetailEditor.Left = 3
            End If
        End If
    End Sub

    Private Sub oPageGeneral_Layout(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles oPageGeneral.Layout
        DoLayout()
    End Sub

#End Region

#End Region

End Class

' Gathers the fixed values the designer code shares: metadata key strings, message and activity
' codes, sentinel value objects, component version thresholds and a catalogue of icon numbers.
' Most nested classes only hold constants and have private constructors, so they cannot be
' instantiated. IconId does the real work: its shared constructor runs once, takes images from
' BExSharedImageList, BExImageServices and a QDuLocalImages list, and appends greyscale or
' overlaid variants to QDgGlobal.ImageList, keeping each new position in a read-only field. Values
' offers shared QDbValue sentinels, and its Is* functions recognise them by reference identity.
Imports System.Drawing.Imaging
Imports com.sap.bi.et.common


''' <summary>
''' Members are reached only through the type name; the private constructor near the top blocks
''' instances of the outer holder.
''' </summary>
Friend NotInheritable Class QDgConstants

    ''' <summary>
    ''' Both transparent-colour constants hold the same value. TransparentColorSAP is the one passed
    ''' to BExImageServices.SAPImage when IconId fetches a keyed image, and the low 24 bits of the
    ''' colour IconId sets on QDgGlobal.ImageList equal it as well.
    ''' </summary>
    Public Const TransparentColorSAP As Integer = &HFF00FF
    Public Const TransparentColorNET As Integer = &HFF00FF

    ''' <summary>
    ''' Plain string form of the marker; Values.QDhMultiple.ToString fetches its own pooled text
    ''' instead, so the two are separate sources for this display string.
    ''' </summary>
    Public Const MultipleValues As String = "(multiple values)"

    Public Const CategoryDesigner As String = "QDExtension"

    Public Const MaxUndoRedoLevel As Integer = 20
    ''' <summary>
    ''' Shares the string "E" with ErrorMessageType.Error, so the two can't be told apart by content
    ''' if both kinds of value travel through the same field.
    ''' </summary>
    Public Const EmptyText As String = "E"
    Public Const OperatorNotSupported As String = "OperatorNotSupported"

    ''' <summary>
    ''' Hard-wired to False, so every branch guarded by this property stays off until the getter
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly Property InstanceDebug() As Boolean
        Get
            Return False
        End Get
    End Property

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Patterns for String.Format: UIDPattern with 7 gives "!VIRTUAL-7" and KeyPattern with 7 gives
    ''' "#!_7". Because each pattern starts with its prefix constant, a value built this way can be
    ''' recognised with StartsWith against that prefix.
    ''' </summary>
    Public NotInheritable Class VirtualKeys
        Public Const UIDPrefix As String = "!VIRTUAL-"
        Public Const UIDPattern As String = UIDPrefix + "{0}"

        Public Const KeyPrefix As String = "#!_"
        Public Const KeyPattern As String = KeyPrefix + "{0}"
        Public Const KeyStart As Integer = 100

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Square brackets let a keyword serve as a name; the same escaping appears on several members
    ''' further down, such as Structure, Date, Error, New and Shared.
    ''' </summary>
    Public NotInheritable Class [Operator]
        Public Const FIX As String = "FIX"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Every entry is a Const, so Visual Basic copies the literal into each place it is used at
    ''' build time; changing a value here reaches only code that is rebuilt. The wording of a name
    ''' and of its string don't always match, for example WithVariableInStructur holds
    ''' "1WITH_VARIABLE", so refer to the constant rather than retyping its text.
    ''' </summary>
    Public NotInheritable Class MetaInfoObjectName
        Public Const Nil As String = ""

        Public Const InfoObject As String = "0IOBJNM"

        Public Const KeyFigure As String = "1KYFNM"
        Public Const Condition As String = "1CONDITION"
        Public Const [Exception] As String = "1EXCEPTION"
        Public Const Characteristic As String = "1CHARACTERISTIC"
        Public Const CharacteristicWithEmptyValue As String = "1CHARACTERISTIC_EMPTY"
        Public Const [Structure] As String = "1STRUC"
        Public Const StructureAll As String = "1STRUC_ALL"

        Public Const Value As String = "1VALUE"

        Public Const Row As String = "1ROW"
        Public Const Column As String = "1COLUMN"
        Public Const [Date] As String = "0DATE"
        Public Const CalendarDay As String = "0CALDAY"
        Public Const HierarchyVersion As String = "0HIER_VERS"
        Public Const HierarchyNode As String = "0HIER_NODE"
        Public Const Currency As String = "0CURRENCY"
        Public Const TranslationTypeCurrency As String = "1CTTNM"
        Public Const Unit As String = "0UNIT"
        Public Const TranslationTypeUnit As String = "1UOMNM"

        Public Const Text As String = "1TEXT"

        Public Const Formula As String = "1FORMULA"
        Public Const FormulaCollision As String = "1FORMULA_COLLISION"

        Public Const ActualData As String = "0ACTUALDATA"
        Public Const AddNLS As String = "0NEARLINE"

        Public Const OperatorGroup As String = "1OPERATOR_GROUP"

        Public Const ScalingFactor As String = "1SCALING_FACTOR"
        Public Const DecimalPlaces As String = "1DECIMAL_PLACES"
        Public Const ValuePresentation As String = "1VALUE_PRESENTATION"
        Public Const ValuePresentationText As String = "1VALUE_PRESENTATION_TEXT"
        Public Const DataChange As String = "1DATA_CHANGE"
        Public Const ResultRows As String = "1RESULT_ROWS"
        Public Const ResultCols As String = "1RESULT_COLS"

        Public Const ZeroSuppression As String = "1ZERO_SUPPRESSION"
        Public Const ZeroSuppressionUsage As String = "1ZERO_SUPPRESSION_USAGE"
        Public Const SignPresentation As String = "1SIGN_PRESENTATION"
        Public Const ZeroPresentation As String = "1ZERO_PRESENTATION"

        Public Const DisplayResult As String = "1DISPLAY_RESULT"

        Public Const Variable As String = "1VARIABLE"
        Public Const VariableExt As String = "1VARIABLE_EXT"
        Public Const VariableType As String = "1VARIABLE_TYPE"
        Public Const ProcessingType As String = "1PROCESSING_TYPE"
        Public Const ParameterSelection As String = "1PARAMETER_SELECTION"
        Public Const EntryType As String = "1ENTRY_TYPE"
        Public Const ReplaceObject As String = "1REPLACE_OBJECT"
        Public Const ReplaceWith As String = "1REPLACE_WITH"
        Public Const ReplaceAttribute As String = "1REPLACE_ATTRIBUTE"
        Public Const ReplaceInterval As String = "1REPLACE_INTERVAL"
        Public Const DimensionSign As String = "1DIMENSION_SIGN"

        Public Const AggregationException As String = "1AGGREGATION_EXCEPTION"

        Public Const InputMode As String = "1INPUT_MODE"
        Public Const InputModeFormula As String = "1INPUT_MODE_FORMULA"

        Public Const LocalAggregationAxis As String = "1LOCAL_AGGREGATION_AXIS"
        Public Const LocalAggregationOnResult As String = "1LOCAL_AGGREGATION_ON_RESULT"
        Public Const LocalAggregationOnItems As String = "1LOCAL_AGGREGATION_ON_ITEMS"

        Public Const SortType As String = "1SORT_TYPE"
        Public Const SortDirection As String = "1SORT_DIRECTION"
        Public Const SortObject As String = "1SORT_OBJECT"

        Public Const HierarchySortType As String = "1HIERARCHY_SORT_TYPE"
        Public Const HierarchyChildPosition As String = "1HIERARCHY_CHILD_POSITION"
        Public Const HierarchySuppressParentsWithOneChild As String = "1HIERARCHY_SUPPRESS_PARENTS_WITH_ONE_CHILD"
        Public Const HierarchySuppressPostableNodes As String = "1HIERARCHY_SUPPRESS_POSTABLE_NODES"

        Public Const HierarchyExpandLevel As String = "1HIERARCHY_EXPAND_LEVEL"
        Public Const UniversalPresentationHierarchyExpandLevel As String = "1UNIVERSAL_PRESENTATION_HIERARCHY_EXPAND_LEVEL"

        Public Const CharacteristicAssignment As String = "1CHARACTERISTIC_ASSIGNMENT"
        Public Const ConditionType As String = "1CONDITION_TYPE"
        Public Const [Operator] As String = "1OPERATOR"

        Public Const ExceptionPresentationOnTuple As String = "1EXCEPTION_PRESENTATION_ON_TUPLE"
        Public Const ExceptionPresentationOnCells As String = "1EXCEPTION_PRESENTATION_ON_CELLS"
        Public Const AlertLevel As String = "1ALERT_LEVEL"
        Public Const ExceptionType As String = "1EXCEPTION_TYPE"
        Public Const ExceptionCellRestrictionOperator As String = "1EXCEPTION_CELL_RESTRICTION_OPERATOR"

        Public Const WithVariableInStructur As String = "1WITH_VARIABLE"

        Public Const HierRest As String = "1HIER_REST"
        Public Const CuDim As String = "1CUDIM"
        Public Const IsEmpty As String = "1IS_EMPTY"

        Public Const MemberAccessMode As String = "1MEMBER_ACCESS_MODE"
        Public Const DrillState As String = "1DRILL_STATE"
        Public Const Hidden As String = "1HIDDEN"

        Public Const Disaggregation As String = "1DISAGGREGATION"
        Public Const DisaggregationNO2 As String = "1DISAGGREGATIONNO2"
        Public Const HierarchyDisaggregation As String = "1HIERARCHY_DISAGGREGATION"
        Public Const DisaggregationFunction As String = "1DISAGGREGATION_FUNCTION"

        Public Const IniViewPrio As String = "1INIVIEW_PRIO"

        Public Const ValueSet As String = "0BUCKET"

        Public Const VisualizationLevel As String = "1VISUALIZATION_LEVEL"

        Public Const Cumulated As String = "1CUMULATED"

        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class Uid
        Public Const Initial As String = "0000000000000000000000000"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Single-letter codes compared as strings; under ordinal comparison case matters, so "e" does
    ''' not equal Error.
    ''' </summary>
    Public NotInheritable Class ErrorMessageType
        Public Const Success As String = "S"
        Public Const Information As String = "I"
        Public Const Warning As String = "W"
        Public Const [Error] As String = "E"
        Public Const Abort As String = "A"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Codes are two-character strings with a leading zero, so they have to be compared as text;
    ''' turning "06" into a number and back yields "6", which matches none of them.
    ''' </summary>
    Public NotInheritable Class AuhorityActivity
        Public Const CreateNew As String = "01"
        Public Const Edit As String = "02"
        Public Const Display As String = "03"
        Public Const Delete As String = "06"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Sentinels here are shared read-only objects tested with Is, which compares references. Only
    ''' these exact instances satisfy the Is* functions; a fresh QDbValue built with the same key
    ''' and text does not.
    ''' </summary>
    Friend NotInheritable Class Values

        ''' <summary>
        ''' The private constructor plus the shared Multiple field make that field the only instance
        ''' of this type, which is what lets IsMultiple rely on identity.
        ''' </summary>
        Public NotInheritable Class QDhMultiple
            Public Const Key As String = "!_#MULTIPLE"

            Public Shared ReadOnly Multiple As New QDhMultiple

            ''' <summary>
            ''' Calls TextPool on every call instead of caching, so the text shown follows whatever
            ''' TextPool returns at that moment.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return QDgGlobal.TextPool("186", "(Multiple values)")
            End Function

            Private Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Its shared DefaultNotDeterminable is a different object from
        ''' Values.DefaultNotDeterminable, although both are built from the same arguments;
        ''' IsDefaultNotDeterminable matches only the one on Values.
        ''' </summary>
        Public NotInheritable Class QDhDefaultNotDeterminable
            Public Shared ReadOnly DefaultNotDeterminable As New QDbValue(
                "DefaultNotDeterminable", QDgGlobal.TextPool("412", "Default not determinable"))

            Public Overrides Function ToString() As String
                Return QDgGlobal.TextPool("412", "Default not determinable")
            End Function

            Private Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Empty carries a single space as display text while ToString on this class returns an
        ''' empty string. IsEmpty tests against Values.Emtpy, not against this field, because the
        ''' two are separate instances.
        ''' </summary>
        Public NotInheritable Class QDhEmpty
            Public Shared ReadOnly Empty As New QDbValue("Empty", " ")

            Public Overrides Function ToString() As String
                Return ""
            End Function

            Private Sub New()
            End Sub
        End Class

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Refers to the same object as QDhMultiple.Multiple, so IsMultiple is true whichever of
        ''' the two references a caller holds.
        ''' </summary>
        Public Shared ReadOnly Multiple As QDhMultiple = QDgConstants.Values.QDhMultiple.Multiple
        ''' <summary>
        ''' Each of these shared fields calls TextPool once, when Values is first used, so its
        ''' display text is fixed from then on, unlike QDhMultiple.ToString, which asks again on
        ''' every call.
        ''' </summary>
        Public Shared ReadOnly DefaultNotDeterminable As QDbValue = New QDbValue("DefaultNotDeterminable", QDgGlobal.TextPool("412", "Default not determinable"))
        ''' <summary>
        ''' Spelled as it stands; IsEmpty compares against this field, and code that needs the empty
        ''' sentinel must pass this reference.
        ''' </summary>
        Public Shared ReadOnly Emtpy As QDbValue = New QDbValue("Empty", " ")
        Public Shared ReadOnly AsInQuery As New QDbValue("As in Query", QDgGlobal.TextPool("420", "As in Query"))
        Public Shared ReadOnly AsInHierarchy As New QDbValue("As in Hierarchy", QDgGlobal.TextPool("422", "As in Hierarchy"))
        Public Shared ReadOnly ExpandAll As New QDbValue("Expand all", QDgGlobal.TextPool("016", "Expand all"))
        Public Shared ReadOnly FromInfoObject As New QDbValue("From InfoObject", QDgGlobal.TextPool("524", "From InfoObject"))
        Public Shared ReadOnly FromVariable As New QDbValue("From variable", QDgGlobal.TextPool("525", "From variable"))

        ''' <summary>
        ''' Reference test only: Nothing gives False, and so does any other object, even one whose
        ''' ToString returns the same text.
        ''' </summary>
        Public Shared Function IsMultiple(ByVal iObject As Object) As Boolean
            Return iObject Is Multiple
        End Function

        Public Shared Function IsDefaultNotDeterminable(ByVal iObject As Object) As Boolean
            Return iObject Is DefaultNotDeterminable
        End Function

        ''' <summary>
        ''' True only for the Emtpy instance; an empty String, a space or Nothing all give False.
        ''' </summary>
        Public Shared Function IsEmpty(ByVal iObject As Object) As Boolean
            Return iObject Is Emtpy
        End Function

        ''' <summary>
        ''' Example: passing New QDbValue("As in Query", ...) returns False, because Is checks
        ''' identity and ignores the key; only the AsInQuery field itself returns True.
        ''' </summary>
        Public Shared Function IsAsInQuery(ByVal iObject As Object) As Boolean
            Return iObject Is AsInQuery
        End Function

        Public Shared Function IsAsInHierarchy(ByVal iObject As Object) As Boolean
            Return iObject Is AsInHierarchy
        End Function

        Public Shared Function IsExpandAll(ByVal iObject As Object) As Boolean
            Return iObject Is ExpandAll
        End Function

        Public Shared Function IsFromInfoObject(ByVal iObject As Object) As Boolean
            Return iObject Is FromInfoObject
        End Function

        Public Shared Function IsFromVariable(ByVal iObject As Object) As Boolean
            Return iObject Is FromVariable
        End Function

    End Class

    ''' <summary>
    ''' Fields are filled once in the shared constructor and hold one of four things: a BExImage
    ''' member converted to Integer, the value Nil, a literal integer, or the position of an image
    ''' the constructor appended to QDgGlobal.ImageList. Appended positions come from Images.Count -
    ''' 1, so they depend on what the list holds when the constructor runs and on the order of the
    ''' assignments.
    ''' </summary>
    Public NotInheritable Class IconId

        ''' <summary>
        ''' Given to entries that get no image of their own, such as Keyfigures, Dimensions,
        ''' Structures and Values; -1 is not a valid position in an image list.
        ''' </summary>
        Public Const Nil As Integer = -1

        Public Shared ReadOnly InfoProvider As Integer
        Public Shared ReadOnly Filter As Integer

        Public Shared ReadOnly Aggregated As Integer
        Public Shared ReadOnly AggregatedAdd As Integer
        Public Shared ReadOnly Rows As Integer
        Public Shared ReadOnly RowsAdd As Integer
        Public Shared ReadOnly Columns As Integer
        Public Shared ReadOnly ColumnsAdd As Integer
        Public Shared ReadOnly QueryView As Integer

        Public Shared ReadOnly Keyfigures As Integer
        Public Shared ReadOnly KeyfigureActive As Integer
        Public Shared ReadOnly CharacteristicActive As Integer
        Public Shared ReadOnly KeyfigureInactive As Integer
        Public Shared ReadOnly CharacteristicInactive As Integer
        Public Shared ReadOnly Dimensions As Integer
        Public Shared ReadOnly Dimension As Integer
        Public Shared ReadOnly Conditions As Integer
        Public Shared ReadOnly Condition As Integer
        Public Shared ReadOnly ConditionSwitched As Integer
        Public Shared ReadOnly Exceptions As Integer
        Public Shared ReadOnly Exception As Integer
        Public Shared ReadOnly ExceptionSwitched As Integer
        Public Shared ReadOnly FilterSpace As Integer
        Public Shared ReadOnly FilterState As Integer
        Public Shared ReadOnly Messages As Integer
        Public Shared ReadOnly Documents As Integer

        Public Shared ReadOnly Ok As Integer
        Public Shared ReadOnly Abort As Integer

        Public Shared ReadOnly [New] As Integer
        Public Shared ReadOnly NewQuery As Integer
        Public Shared ReadOnly Open As Integer
        Public Shared ReadOnly Save As Integer
        Public Shared ReadOnly SaveAs As Integer
        Public Shared ReadOnly SaveAll As Integer
        Public Shared ReadOnly Delete As Integer
        Public Shared ReadOnly DeleteQuery As Integer
        Public Shared ReadOnly Remove As Integer

        Public Shared ReadOnly Cell As Integer
        Public Shared ReadOnly CellVeryHidden As Integer
        Public Shared ReadOnly CellSwitched As Integer
        Public Shared ReadOnly CellVeryHiddenSwitched As Integer
        Public Shared ReadOnly Cells As Integer
        Public Shared ReadOnly Properties As Integer
        Public Shared ReadOnly PropertiesQuery As Integer

        Public Shared ReadOnly Check As Integer
        Public Shared ReadOnly WhereUsed As Integer
        Public Shared ReadOnly Edit As Integer
        Public Shared ReadOnly EditChange As Integer

        Public Shared ReadOnly FlatMode As Integer
        Public Shared ReadOnly TechicalNames As Integer

        Public Shared ReadOnly ContextMenu As Integer
        Public Shared ReadOnly Help As Integer
        Public Shared ReadOnly ErrorHelp As Integer

        Public Shared ReadOnly Cut As Integer
        Public Shared ReadOnly Copy As Integer
        Public Shared ReadOnly Paste As Integer
        Public Shared ReadOnly Undo As Integer
        Public Shared ReadOnly Redo As Integer

        Public Shared ReadOnly Search As Integer
        Public Shared ReadOnly SearchNext As Integer
        Public Shared ReadOnly SearchResults As Integer

        Public Shared ReadOnly Structures As Integer
        Public Shared ReadOnly StructuresKeyfigure As Integer
        Public Shared ReadOnly StructuresCharacteristic As Integer
        Public Shared ReadOnly StructureLocal As Integer
        Public Shared ReadOnly StructureShared As Integer
        Public Shared ReadOnly Drilldown As Integer
        Public Shared ReadOnly DrilldownExtended As Integer
        Public Shared ReadOnly DrilldownSwitched As Integer
        Public Shared ReadOnly DrilldownHierarchy As Integer
        Public Shared ReadOnly DrilldownHierarchySwitched As Integer
        Public Shared ReadOnly DrilldownShared As Integer
        Public Shared ReadOnly DrilldownHierarchyShared As Integer

        Public Shared ReadOnly StructureMemberSelection As Integer
        Public Shared ReadOnly StructureMemberSelectionHidden As Integer
        Public Shared ReadOnly StructureMemberSelectionVeryHidden As Integer
        Public Shared ReadOnly StructureMemberSelectionSwitched As Integer
        Public Shared ReadOnly StructureMemberSelectionHiddenSwitched As Integer
        Public Shared ReadOnly StructureMemberSelectionVeryHiddenSwitched As Integer

        Public Shared ReadOnly StructureMemberFormula As Integer
        Public Shared ReadOnly StructureMemberFormulaHidden As Integer
        Public Shared ReadOnly StructureMemberFormulaVeryHidden As Integer
        Public Shared ReadOnly StructureMemberFormulaSwitched As Integer
        Public Shared ReadOnly StructureMemberFormulaHiddenSwitched As Integer
        Public Shared ReadOnly StructureMemberFormulaVeryHiddenSwitched As Integer

        Public Shared ReadOnly StructureMemberKeyfigSelection As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionHidden As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionVeryHidden As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionSwitched As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionHiddenSwitched As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionVeryHiddenSwitched As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionExtended As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionHiddenExtended As Integer
        Public Shared ReadOnly StructureMemberKeyfigSelectionVeryHiddenExtended As Integer

        Public Shared ReadOnly StructureMemberKeyfigFormula As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaHidden As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaVeryHidden As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaSwitched As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaHiddenSwitched As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaVeryHiddenSwitched As Integer

        Public Shared ReadOnly StructureMemberKeyfigFormulaInverse As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaHiddenInverse As Integer
        Public Shared ReadOnly StructureMemberKeyfigFormulaVeryHiddenInverse As Integer
        Public Shared ReadOnly CalculatedKeyfigure As Integer
        Public Shared ReadOnly CalculatedKeyfigureHidden As Integer
        Public Shared ReadOnly CalculatedKeyfigureVeryHidden As Integer
        Public Shared ReadOnly RestrictedKeyfigure As Integer
        Public Shared ReadOnly RestrictedKeyfigureHidden As Integer
        Public Shared ReadOnly RestrictedKeyfigureVeryHidden As Integer

        Public Shared ReadOnly VariableShared As Integer
        Public Shared ReadOnly VariableChecked As Integer
        Public Shared ReadOnly Variable As Integer
        Public Shared ReadOnly Variables As Integer

        Public Shared ReadOnly VariableHierarchy As Integer
        Public Shared ReadOnly VariableNotHierarchy As Integer
        Public Shared ReadOnly VariableEqual As Integer
        Public Shared ReadOnly VariableNotEqual As Integer
        Public Shared ReadOnly VariableGreaterEqual As Integer
        Public Shared ReadOnly VariableGreater As Integer
        Public Shared ReadOnly VariableLessEqual As Integer
        Public Shared ReadOnly VariableLess As Integer
        Public Shared ReadOnly VariableInterval As Integer
        Public Shared ReadOnly VariableNotInterval As Integer

        Public Shared ReadOnly Value As Integer
        Public Shared ReadOnly Values As Integer

        Public Shared ReadOnly ValueHierarchy As Integer
        Public Shared ReadOnly ValueNotHierarchy As Integer
        Public Shared ReadOnly ValueEqual As Integer
        Public Shared ReadOnly ValueNotEqual As Integer
        Public Shared ReadOnly ValueGreaterEqual As Integer
        Public Shared ReadOnly ValueGreater As Integer
        Public Shared ReadOnly ValueLessEqual As Integer
        Public Shared ReadOnly ValueLess As Integer
        Public Shared ReadOnly ValueInterval As Integer
        Public Shared ReadOnly ValueNotInterval As Integer

        Public Shared ReadOnly Pattern As Integer
        Public Shared ReadOnly PatternExcl As Integer

        Public Shared ReadOnly Attribute As Integer
        Public Shared ReadOnly AttributeExtension As Integer
        Public Shared ReadOnly AttributeSwitched As Integer
        Public Shared ReadOnly Attributes As Integer

        Public Shared ReadOnly Preview As Integer
        Public Shared ReadOnly Wait As Integer

        Public Shared ReadOnly Expand As Integer
        Public Shared ReadOnly Collapse As Integer
        Public Shared ReadOnly OpenFolder As Integer
        Public Shared ReadOnly ClosedFolder As Integer

        Public Shared ReadOnly MessageSuccess As Integer
        Public Shared ReadOnly MessageInformation As Integer
        Public Shared ReadOnly MessageWarning As Integer
        Public Shared ReadOnly MessageError As Integer
        Public Shared ReadOnly MessageAbort As Integer

        Public Shared ReadOnly InsertFavorites As Integer
        Public Shared ReadOnly SystemUserMenu As Integer

        Public Shared ReadOnly Change As Integer
        Public Shared ReadOnly Display As Integer

        Public Shared ReadOnly WorkingPlan As Integer
        Public Shared ReadOnly Assistant As Integer
        Public Shared ReadOnly About As Integer
        Public Shared ReadOnly ServerError As Integer

        Public Shared ReadOnly TaskBar As Integer

        Public Shared ReadOnly Sheet As Integer
        Public Shared ReadOnly Sheets As Integer

        Public Shared ReadOnly SelectionObjects As Integer
        Public Shared ReadOnly SelectionObjectShared As Integer
        Public Shared ReadOnly SelectionObjectLocal As Integer

        Public Shared ReadOnly ErrorNavigate As Integer

        Public Shared ReadOnly Up As Integer
        Public Shared ReadOnly Down As Integer
        Public Shared ReadOnly ValueHelp As Integer
        Public Shared ReadOnly PreviewLocal As Integer

        '' Used by QDsInfoBox
        Public Shared ReadOnly Query As Integer

        '' Used by QDbInfoBox
        Public Shared ReadOnly SortUndefined As Integer
        Public Shared ReadOnly SortAscending As Integer
        Public Shared ReadOnly SortDescending As Integer
        Public Shared ReadOnly Refresh As Integer

        ' binary representation of the infoproviders
        Public Shared ReadOnly EnterpriseReport As Integer
        Public Shared ReadOnly WebTemplate As Integer
        Public Shared ReadOnly Workbook As Integer
        Public Shared ReadOnly WebView As Integer
        Public Shared ReadOnly Xcelsius As Integer
        Public Shared ReadOnly AnalysisProcess As Integer
        Public Shared ReadOnly CrystalReport As Integer
        Public Shared ReadOnly Aggregates As Integer

        ' icons used inside the object list tree
        Public Shared ReadOnly WebItem7X As Integer
        Public Shared ReadOnly WebTemplate7X As Integer
        Public Shared ReadOnly BroadcastSetting As Integer
        Public Shared ReadOnly CurrencyTranslation As Integer
        Public Shared ReadOnly UnitTranslation As Integer
        Public Shared ReadOnly DataTransferProcess As Integer
        Public Shared ReadOnly InfoPackage As Integer
        Public Shared ReadOnly KPIDefinition As Integer

        Public Shared ReadOnly PlanningSequenceGUI As Integer
        Public Shared ReadOnly PlanningServiceGUI As Integer
        Public Shared ReadOnly ReportReportInterface As Integer
        Public Shared ReadOnly ReportingAgent As Integer

        ' ao
        Public Shared ReadOnly AnalysisOfficeWDComponent As Integer
        Public Shared ReadOnly AnalysisOfficeWDApplication As Integer
        Public Shared ReadOnly AnalysisOfficeExcel As Integer
        Public Shared ReadOnly AnalysisOfficePPT As Integer

        ''' <summary>
        ''' Runs once, before the first access to any IconId member. Order matters: each appending
        ''' ImageIndex call returns the count minus one, so moving a line renumbers every later
        ''' appended image, and a variant built from another field (a VeryHidden from its Hidden)
        ''' reads whatever that field holds at that point, which is 0 if it hasn't been assigned
        ''' yet.
        ''' </summary>
        Shared Sub New()

            ' Set before this constructor appends anything; the literal's low 24 bits equal
            ' TransparentColorNET and its top byte gives full alpha.
            QDgGlobal.ImageList.TransparentColor = Color.FromArgb(&HFFFF00FF)

            InfoProvider = BExSharedImageList.BExImage.InfoCube
            Filter = BExSharedImageList.BExImage.SelectionObjectFilter

            ' Literal numbers here and at Dimension, FilterSpace, FilterState, Messages, Documents
            ' and PropertiesQuery are stored as given; no image is appended for them.
            QueryView = 217

            Keyfigures = Nil
            KeyfigureActive = BExSharedImageList.BExImage.KeyFigure
            CharacteristicActive = BExSharedImageList.BExImage.Characteristic
            KeyfigureInactive = BExSharedImageList.BExImage.KeyFigureInactive
            CharacteristicInactive = BExSharedImageList.BExImage.CharacteristicInactive
            Dimensions = Nil
            Dimension = 320
            Value = BExSharedImageList.BExImage.Value
            Conditions = BExSharedImageList.BExImage.Conditions
            Condition = BExSharedImageList.BExImage.Conditions
            ' A BExImage first argument with a LocalIconIndex second binds to the (BExImage,
            ' Integer) overlay overload because the enum widens to Integer; the local Switch image
            ' is drawn over a copy of the shared Conditions image and the result is appended.
            ConditionSwitched = ImageIndex(BExSharedImageList.BExImage.Conditions, LocalIconIndex.Switch)
            Exceptions = BExSharedImageList.BExImage.Exceptions
            Exception = BExSharedImageList.BExImage.Exceptions
            ExceptionSwitched = ImageIndex(BExSharedImageList.BExImage.Exceptions, LocalIconIndex.Switch)
            FilterSpace = 325
            FilterState = 326
            Messages = 216
            Documents = 212

            ' A single LocalIconIndex binds to ImageIndex(Integer), which copies that local image
            ' unchanged into the global list. With two LocalIconIndex arguments the (Integer,
            ' Integer) overload draws the second over a copy of the first, as with Rows plus Add
            ' below.
            Aggregated = ImageIndex(LocalIconIndex.Aggregated)
            AggregatedAdd = ImageIndex(LocalIconIndex.Aggregated, LocalIconIndex.Add)
            Rows = ImageIndex(LocalIconIndex.Rows)
            RowsAdd = ImageIndex(LocalIconIndex.Rows, LocalIconIndex.Add)
            Columns = ImageIndex(LocalIconIndex.Columns)
            ColumnsAdd = ImageIndex(LocalIconIndex.Columns, LocalIconIndex.Add)

            Ok = BExSharedImageList.BExImage.Ok
            Abort = BExSharedImageList.BExImage.Cancel

            ' Direct assignments like these append nothing, and several fields share one source
            ' image, for example New and NewQuery, or Delete, DeleteQuery and Remove.
            [New] = BExSharedImageList.BExImage.DocumentNew
            NewQuery = BExSharedImageList.BExImage.DocumentNew
            Open = BExSharedImageList.BExImage.DocumentOpen
            Save = BExSharedImageList.BExImage.Save
            SaveAs = BExSharedImageList.BExImage.DocumentSaveAs
            Delete = BExSharedImageList.BExImage.Delete
            DeleteQuery = BExSharedImageList.BExImage.Delete
            Remove = BExSharedImageList.BExImage.Delete

            Cell = BExSharedImageList.BExImage.Cell
            ' The first call greys the shared Cell image into a new global entry. On the next line
            ' CellVeryHidden is an Integer, so the call binds to the global-index overload and
            ' greys that entry again. VeryHidden is therefore greyscale applied twice, the same
            ' pattern as the Hidden and VeryHidden pairs below, and two images are appended while
            ' the field keeps only the second position.
            CellVeryHidden = ImageIndex(BExSharedImageList.BExImage.Cell, QDeImageModifier.Greyscale)
            CellVeryHidden = ImageIndex(CellVeryHidden, QDeImageModifier.Greyscale)
            CellSwitched = ImageIndex(BExSharedImageList.BExImage.Cell, LocalIconIndex.Switch)
            ' Starts from CellSwitched, so the switched image has to be appended on the line above
            ' before this greyscale pass reads it by index.
            CellVeryHiddenSwitched = ImageIndex(CellSwitched, QDeImageModifier.Greyscale)
            CellVeryHiddenSwitched = ImageIndex(CellVeryHiddenSwitched, QDeImageModifier.Greyscale)
            Cells = BExSharedImageList.BExImage.Cell
            Properties = BExSharedImageList.BExImage.Properties
            Check = BExSharedImageList.BExImage.Check
            WhereUsed = BExSharedImageList.BExImage.WhereUsed
            Edit = BExSharedImageList.BExImage.ToggleEdit

            EditChange = BExSharedImageList.BExImage.Toggle

            FlatMode = BExSharedImageList.BExImage.FlatMode
            TechicalNames = BExSharedImageList.BExImage.TechicalNames

            ContextMenu = BExSharedImageList.BExImage.ContextMenu
            Help = BExSharedImageList.BExImage.Help
            ErrorHelp = BExSharedImageList.BExImage.InformationError

            Cut = BExSharedImageList.BExImage.Cut
            Copy = BExSharedImageList.BExImage.Copy
            Paste = BExSharedImageList.BExImage.Paste
            Undo = BExSharedImageList.BExImage.Undo
            Redo = BExSharedImageList.BExImage.Redo

            Search = BExSharedImageList.BExImage.Search
            SearchNext = BExSharedImageList.BExImage.SearchNext

            Structures = Nil
            StructuresKeyfigure = Nil
            StructuresCharacteristic = Nil
            StructureLocal = BExSharedImageList.BExImage.Structure
            ' The local Shared image is drawn over a copy of the Structure image; StructureLocal
            ' keeps the plain shared image and appends nothing.
            StructureShared = ImageIndex(BExSharedImageList.BExImage.Structure, LocalIconIndex.Shared)
            Drilldown = BExSharedImageList.BExImage.Characteristic
            DrilldownExtended = ImageIndex(BExSharedImageList.BExImage.Characteristic, LocalIconIndex.Add)
            DrilldownSwitched = ImageIndex(BExSharedImageList.BExImage.Characteristic, LocalIconIndex.Switch)
            DrilldownHierarchy = BExSharedImageList.BExImage.Hierarchy
            DrilldownHierarchySwitched = ImageIndex(BExSharedImageList.BExImage.Hierarchy, LocalIconIndex.Switch)
            DrilldownShared = BExSharedImageList.BExImage.Characteristic
            DrilldownHierarchyShared = BExSharedImageList.BExImage.Hierarchy

            ' Hidden greys the base image; VeryHidden greys the Hidden entry by its global index.
            ' An Integer first argument means a global-list position only when the second argument
            ' is a QDeImageModifier; with an Integer or LocalIconIndex second argument it would be
            ' read as a position in the local list instead.
            StructureMemberSelection = BExSharedImageList.BExImage.Characteristic
            StructureMemberSelectionHidden = ImageIndex(BExSharedImageList.BExImage.Characteristic, QDeImageModifier.Greyscale)
            StructureMemberSelectionVeryHidden = ImageIndex(StructureMemberSelectionHidden, QDeImageModifier.Greyscale)
            StructureMemberSelectionSwitched = ImageIndex(BExSharedImageList.BExImage.Characteristic, LocalIconIndex.Switch)
            StructureMemberSelectionHiddenSwitched = ImageIndex(StructureMemberSelectionSwitched, QDeImageModifier.Greyscale)
            StructureMemberSelectionVeryHiddenSwitched = ImageIndex(StructureMemberSelectionHiddenSwitched, QDeImageModifier.Greyscale)

            StructureMemberFormula = BExSharedImageList.BExImage.Symbol
            StructureMemberFormulaHidden = ImageIndex(BExSharedImageList.BExImage.Symbol, QDeImageModifier.Greyscale)
            StructureMemberFormulaVeryHidden = ImageIndex(StructureMemberFormulaHidden, QDeImageModifier.Greyscale)
            StructureMemberFormulaSwitched = ImageIndex(BExSharedImageList.BExImage.Symbol, LocalIconIndex.Switch)
            StructureMemberFormulaHiddenSwitched = ImageIndex(StructureMemberFormulaSwitched, QDeImageModifier.Greyscale)
            StructureMemberFormulaVeryHiddenSwitched = ImageIndex(StructureMemberFormulaHiddenSwitched, QDeImageModifier.Greyscale)

            ' Three chains grow from the KeyFigure base: plain, Extended (Add overlay) and
            ' Switched, each followed by a Hidden and a VeryHidden greyscale step. Every step
            ' after the plain one appends exactly one image.
            StructureMemberKeyfigSelection = BExSharedImageList.BExImage.KeyFigure
            StructureMemberKeyfigSelectionHidden = ImageIndex(BExSharedImageList.BExImage.KeyFigure, QDeImageModifier.Greyscale)
            StructureMemberKeyfigSelectionVeryHidden = ImageIndex(StructureMemberKeyfigSelectionHidden, QDeImageModifier.Greyscale)
            StructureMemberKeyfigSelectionExtended = ImageIndex(BExSharedImageList.BExImage.KeyFigure, LocalIconIndex.Add)
            StructureMemberKeyfigSelectionHiddenExtended = ImageIndex(StructureMemberKeyfigSelectionExtended, QDeImageModifier.Greyscale)
            StructureMemberKeyfigSelectionVeryHiddenExtended = ImageIndex(StructureMemberKeyfigSelectionHiddenExtended, QDeImageModifier.Greyscale)
            StructureMemberKeyfigSelectionSwitched = ImageIndex(BExSharedImageList.BExImage.KeyFigure, LocalIconIndex.Switch)
            StructureMemberKeyfigSelectionHiddenSwitched = ImageIndex(StructureMemberKeyfigSelectionSwitched, QDeImageModifier.Greyscale)
            StructureMemberKeyfigSelectionVeryHiddenSwitched = ImageIndex(StructureMemberKeyfigSelectionHiddenSwitched, QDeImageModifier.Greyscale)

            StructureMemberKeyfigFormula = BExSharedImageList.BExImage.KeyFigureSymbol
            StructureMemberKeyfigFormulaHidden = ImageIndex(BExSharedImageList.BExImage.KeyFigureSymbol, QDeImageModifier.Greyscale)
            StructureMemberKeyfigFormulaVeryHidden = ImageIndex(StructureMemberKeyfigFormulaHidden, QDeImageModifier.Greyscale)
            ' Same scheme on the KeyFigureSymbol base, with Inverse and Switch overlays as the
            ' chain heads.
            StructureMemberKeyfigFormulaInverse = ImageIndex(BExSharedImageList.BExImage.KeyFigureSymbol, LocalIconIndex.Inverse)
            StructureMemberKeyfigFormulaHiddenInverse = ImageIndex(StructureMemberKeyfigFormulaInverse, QDeImageModifier.Greyscale)
            StructureMemberKeyfigFormulaVeryHiddenInverse = ImageIndex(StructureMemberKeyfigFormulaHiddenInverse, QDeImageModifier.Greyscale)
            StructureMemberKeyfigFormulaSwitched = ImageIndex(BExSharedImageList.BExImage.KeyFigureSymbol, LocalIconIndex.Switch)
            StructureMemberKeyfigFormulaHiddenSwitched = ImageIndex(StructureMemberKeyfigFormulaSwitched, QDeImageModifier.Greyscale)
            StructureMemberKeyfigFormulaVeryHiddenSwitched = ImageIndex(StructureMemberKeyfigFormulaHiddenSwitched, QDeImageModifier.Greyscale)

            ' The Shared overlay sets these apart from the structure-member icons built on the
            ' same KeyFigure and KeyFigureSymbol bases; the Hidden and VeryHidden steps again grey
            ' the previous entry.
            RestrictedKeyfigure = ImageIndex(BExSharedImageList.BExImage.KeyFigure, LocalIconIndex.Shared)
            RestrictedKeyfigureHidden = ImageIndex(RestrictedKeyfigure, QDeImageModifier.Greyscale)
            RestrictedKeyfigureVeryHidden = ImageIndex(RestrictedKeyfigureHidden, QDeImageModifier.Greyscale)

            CalculatedKeyfigure = ImageIndex(BExSharedImageList.BExImage.KeyFigureSymbol, LocalIconIndex.Shared)
            CalculatedKeyfigureHidden = ImageIndex(CalculatedKeyfigure, QDeImageModifier.Greyscale)
            CalculatedKeyfigureVeryHidden = ImageIndex(CalculatedKeyfigureHidden, QDeImageModifier.Greyscale)

            Variable = BExSharedImageList.BExImage.Variable
            VariableShared = ImageIndex(BExSharedImageList.BExImage.Variable, LocalIconIndex.Shared)
            VariableChecked = ImageIndex(BExSharedImageList.BExImage.Variable, LocalIconIndex.Checked)
            Variables = Nil
            ' Every operator variant of Variable gets the Shared overlay, so each appends one
            ' image; the Value* counterparts below take shared images as they are and append
            ' nothing.
            VariableHierarchy = ImageIndex(BExSharedImageList.BExImage.VariableHierarchy, LocalIconIndex.Shared)
            VariableNotHierarchy = ImageIndex(BExSharedImageList.BExImage.VariableNotHierarchy, LocalIconIndex.Shared)
            VariableEqual = ImageIndex(BExSharedImageList.BExImage.VariableEqual, LocalIconIndex.Shared)
            VariableNotEqual = ImageIndex(BExSharedImageList.BExImage.VariableNotEqual, LocalIconIndex.Shared)
            VariableGreaterEqual = ImageIndex(BExSharedImageList.BExImage.VariableGreaterEqual, LocalIconIndex.Shared)
            VariableGreater = ImageIndex(BExSharedImageList.BExImage.VariableGreater, LocalIconIndex.Shared)
            VariableLessEqual = ImageIndex(BExSharedImageList.BExImage.VariableLessEqual, LocalIconIndex.Shared)
            VariableLess = ImageIndex(BExSharedImageList.BExImage.VariableLess, LocalIconIndex.Shared)
            VariableInterval = ImageIndex(BExSharedImageList.BExImage.VariableInterval, LocalIconIndex.Shared)
            VariableNotInterval = ImageIndex(BExSharedImageList.BExImage.VariableNotInterval, LocalIconIndex.Shared)

            Value = BExSharedImageList.BExImage.Value
            Values = Nil

            ValueHierarchy = BExSharedImageList.BExImage.VariableValueHierarchy
            ValueNotHierarchy = BExSharedImageList.BExImage.VariableValueNotHierarchy
            ValueEqual = BExSharedImageList.BExImage.VariableValueEqual
            ValueNotEqual = BExSharedImageList.BExImage.VariableValueNotEqual
            ValueGreaterEqual = BExSharedImageList.BExImage.VariableValueGreaterEqual
            ValueGreater = BExSharedImageList.BExImage.VariableValueGreater
            ValueLessEqual = BExSharedImageList.BExImage.VariableValueLessEqual
            ValueLess = BExSharedImageList.BExImage.VariableValueLess
            ValueInterval = BExSharedImageList.BExImage.VariableValueInterval
            ValueNotInterval = BExSharedImageList.BExImage.VariableValueNotInterval

            Pattern = BExSharedImageList.BExImage.VariablePattern

            PatternExcl = BExSharedImageList.BExImage.VariablePatternExcl

            ' Attribute comes straight from the local list, while Extension and Switched overlay
            ' Add and Switch on a copy of the same local image.
            Attribute = ImageIndex(LocalIconIndex.Attribute)
            AttributeExtension = ImageIndex(LocalIconIndex.Attribute, LocalIconIndex.Add)
            AttributeSwitched = ImageIndex(LocalIconIndex.Attribute, LocalIconIndex.Switch)
            Attributes = Nil

            Preview = BExSharedImageList.BExImage.Preview
            Wait = BExSharedImageList.BExImage.Wait

            Expand = BExSharedImageList.BExImage.TreeExpand
            Collapse = BExSharedImageList.BExImage.TreeCollapse
            OpenFolder = BExSharedImageList.BExImage.FavoriteFolderOpen
            ClosedFolder = BExSharedImageList.BExImage.InfoproviderFolder

            MessageSuccess = BExSharedImageList.BExImage.Ok
            MessageInformation = BExSharedImageList.BExImage.Information
            MessageWarning = BExSharedImageList.BExImage.Warning
            MessageError = BExSharedImageList.BExImage.Error
            MessageAbort = BExSharedImageList.BExImage.InformationCancel

            InsertFavorites = BExSharedImageList.BExImage.FavoriteInsert
            SystemUserMenu = BExSharedImageList.BExImage.SystemUserMenu

            Change = BExSharedImageList.BExImage.Change
            Display = BExSharedImageList.BExImage.Display

            WorkingPlan = BExSharedImageList.BExImage.TechicalNames
            Assistant = BExSharedImageList.BExImage.CheckExtended
            About = BExSharedImageList.BExImage.BExProduct
            ServerError = BExSharedImageList.BExImage.DebugServerError

            TaskBar = BExSharedImageList.BExImage.Tasks

            ' Sheet and Query use the same shared image; with this constructor, reading either
            ' field gives one value.
            Sheet = BExSharedImageList.BExImage.Query
            Sheets = Nil
            SelectionObjects = Nil
            SelectionObjectShared = ImageIndex(BExSharedImageList.BExImage.SelectionObject, LocalIconIndex.Shared)
            SelectionObjectLocal = BExSharedImageList.BExImage.SelectionObject

            ErrorNavigate = BExSharedImageList.BExImage.GoToErrorPosition

            Up = BExSharedImageList.BExImage.Up
            Down = BExSharedImageList.BExImage.Down
            PropertiesQuery = 219
            ValueHelp = BExSharedImageList.BExImage.SearchF4
            PreviewLocal = BExSharedImageList.BExImage.PreviewL

            Query = BExSharedImageList.BExImage.Query

            SortUndefined = BExSharedImageList.BExImage.SortUndefined
            SortAscending = BExSharedImageList.BExImage.SortAscending
            SortDescending = BExSharedImageList.BExImage.SortDescending
            Refresh = BExSharedImageList.BExImage.RefreshNavigation

            ' binary representation of the infoproviders
            EnterpriseReport = BExSharedImageList.BExImage.Report
            WebTemplate = BExSharedImageList.BExImage.Template
            Workbook = BExSharedImageList.BExImage.Document
            WebView = BExSharedImageList.BExImage.View
            Xcelsius = BExSharedImageList.BExImage.Xcelsius
            AnalysisProcess = BExSharedImageList.BExImage.AnalysisProcess
            CrystalReport = BExSharedImageList.BExImage.CrystalReport
            Aggregates = BExSharedImageList.BExImage.Aggregates

            WebItem7X = BExSharedImageList.BExImage.WebItem7X
            WebTemplate7X = BExSharedImageList.BExImage.Template7X
            BroadcastSetting = BExSharedImageList.BExImage.BroadcastSetting
            CurrencyTranslation = BExSharedImageList.BExImage.CurrencyTranslation
            UnitTranslation = BExSharedImageList.BExImage.UnitTranslation
            DataTransferProcess = BExSharedImageList.BExImage.DataTransferProcess
            InfoPackage = BExSharedImageList.BExImage.InfoPackage
            KPIDefinition = BExSharedImageList.BExImage.KPIDefinition

            PlanningSequenceGUI = BExSharedImageList.BExImage.PlanningSequenceGUI
            PlanningServiceGUI = BExSharedImageList.BExImage.PlanningServiceGUI
            ReportReportInterface = BExSharedImageList.BExImage.ReportReportInterface
            ReportingAgent = BExSharedImageList.BExImage.ReportingAgent

            ' ao
            AnalysisOfficeWDComponent = BExSharedImageList.BExImage.AnalysisOfficeWDComponent
            AnalysisOfficeWDApplication = BExSharedImageList.BExImage.AnalysisOfficeWDApplication
            AnalysisOfficeExcel = BExSharedImageList.BExImage.AnalysisOfficeExcel
            AnalysisOfficePPT = BExSharedImageList.BExImage.AnalysisOfficePPT

            ' Appended last, so its position follows every other image this constructor adds.
            SaveAll = ImageIndex(LocalIconIndex.BWSaveAll)

        End Sub

        ' local images for use on forms
        Private Shared mLocalImages As New QDuLocalImages

        ''' <summary>
        ''' Fetches the keyed image with TransparentColorSAP and discards the returned image, then
        ''' returns what SAPImageListIndexByKey reports for the same key. This overload appends
        ''' nothing to QDgGlobal.ImageList, so its result doesn't come from that list's count.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iKey As String) As Integer
            BExImageServices.SAPImage(iKey, TransparentColorSAP)
            Return BExImageServices.SAPImageListIndexByKey(iKey)
        End Function

        ''' <summary>
        ''' Treats iIndex as a position in mLocalImages.LocalImageList, that is a LocalIconIndex
        ''' value, and adds that image unchanged; the return is its new position in
        ''' QDgGlobal.ImageList. mLocalImages exists here because Visual Basic runs shared field
        ''' initializers ahead of the Shared Sub New body.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iIndex As Integer) As Integer
            QDgGlobal.ImageList.Images.Add(mLocalImages.LocalImageList.Images(iIndex))
            Return QDgGlobal.ImageList.Images.Count - 1
        End Function

        ''' <summary>
        ''' The base is the keyed image, fetched with -1 instead of TransparentColorSAP; a missing
        ''' image becomes a blank 14 x 14 bitmap, so the call still appends an entry. The overlay
        ''' goes onto a copy, and the fetched original is disposed once the copy exists.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iKey As String, ByVal iIndex As Integer) As Integer
            Dim lSourceImage As Image = BExImageServices.SAPImage(iKey, -1)
            If lSourceImage Is Nothing Then lSourceImage = New Bitmap(14, 14)
            Dim lIndex As Integer = OverlayImage(mLocalImages.LocalImageList.Images(iIndex), New Bitmap(lSourceImage))
            lSourceImage.Dispose()
            Return lIndex
        End Function

        ''' <summary>
        ''' Same as the keyed overload but for a BExImage. The shared image is copied, not drawn on,
        ''' so the image BExSharedImageList hands out keeps its look; this overload doesn't dispose
        ''' it.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iKey As BExSharedImageList.BExImage, ByVal iIndex As Integer) As Integer
            Dim lSourceImage As Image = BExSharedImageList.Image(iKey)
            If lSourceImage Is Nothing Then lSourceImage = New Bitmap(14, 14)
            Return OverlayImage(mLocalImages.LocalImageList.Images(iIndex), New Bitmap(lSourceImage))
        End Function

        ''' <summary>
        ''' iKey2 is drawn over a copy of iKey1; both images are fetched with -1.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iKey1 As String, ByVal iKey2 As String) As Integer
            Return OverlayImage(BExImageServices.SAPImage(iKey2, -1), New Bitmap(BExImageServices.SAPImage(iKey1, -1)))
        End Function

        ''' <summary>
        ''' Both arguments are positions in the local list: iOverlayIndex is drawn over a copy of
        ''' iBaseIndex. Example: Aggregated with Add draws local image 8 over a copy of local image
        ''' 0.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iBaseIndex As Integer, ByVal iOverlayIndex As Integer) As Integer
            Return OverlayImage(mLocalImages.LocalImageList.Images(iOverlayIndex), New Bitmap(mLocalImages.LocalImageList.Images(iBaseIndex)))
        End Function

        ''' <summary>
        ''' Passes the shared BExImage to ModifyImage, which appends the modified result and returns
        ''' its position.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iKey As BExSharedImageList.BExImage, ByVal iModifier As QDeImageModifier) As Integer
            Return ModifyImage(BExSharedImageList.Image(iKey), iModifier)
        End Function

        ''' <summary>
        ''' iGlobalIndex is read from QDgGlobal.ImageList, so it must name an entry that already
        ''' exists when the constructor reaches this call; this is how each VeryHidden variant is
        ''' made from its Hidden one.
        ''' </summary>
        Private Shared Function ImageIndex(ByVal iGlobalIndex As Integer, ByVal iModifier As QDeImageModifier) As Integer
            Return ModifyImage(QDgGlobal.ImageList.Images(iGlobalIndex), iModifier)
        End Function

        ''' <summary>
        ''' Draws the source through QDgGraphics.DrawImageModified at the top-left of a fresh bitmap
        ''' and appends that bitmap. The Using block ends before the Add, so drawing is finished
        ''' before the list receives the bitmap, and the bitmap stays owned by the list.
        ''' </summary>
        Private Shared Function ModifyImage(ByVal iSourceImage As Image, ByVal iModifier As QDeImageModifier) As Integer
            Dim lTargetImage As Image
            lTargetImage = New Bitmap(16, 16) 'to obey ImageList size 16 x 16
            Using lGraphics As Graphics = Graphics.FromImage(lTargetImage)
                QDgGraphics.DrawImageModified( _
                    lGraphics, _
                    iModifier, iSourceImage, 0, 0)
            End Using

            'Register image at global image list
            QDgGlobal.ImageList.Images.Add(lTargetImage)
            Return QDgGlobal.ImageList.Images.Count - 1
        End Function

        ''' <summary>
        ''' Draws iSourceImage at its own size onto the top-left of iTargetBitmap, which is the base
        ''' copy, then appends the target and returns its position. Overlay pixels outside the
        ''' base's bounds are cut off; a 16 x 16 overlay on the 14 x 14 fallback loses its last two
        ''' rows and columns.
        ''' </summary>
        Private Shared Function OverlayImage(ByVal iSourceImage As Image, ByVal iTargetBitmap As Bitmap) As Integer

            Using lGraphics As Graphics = Graphics.FromImage(iTargetBitmap)
                lGraphics.DrawImageUnscaled(iSourceImage, 0, 0)
            End Using

            'Register image at global image list
            QDgGlobal.ImageList.Images.Add(iTargetBitmap)
            Return QDgGlobal.ImageList.Images.Count - 1
        End Function

        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Holds no members; the private constructor keeps it from being instantiated, and as a Private
    ''' nested class it is visible only inside QDgConstants.
    ''' </summary>
    Private NotInheritable Class IconKey
        Private Sub New()
        End Sub
    End Class

#Region "Version Check"

    ' Empirical rule for the version constant
    ' SP Version * 10 + Correction + Hotfix
    ' Version numbers will only be incremented for SP version levels

    Public Enum ComponentVersion
        ' Version check for Infocubes
        Bw30Minimal = 11 '.A  -> Possible with 3.0 SP 5

        ' Version check for Infocubes
        Bw30Maximal = 15 '.A  -> Possible with 3.0 SP 5

        ' Version check for ODS (Apollo)
        ApolloMinimal = 100 ' -> Possible with Apollo SP 1

        ''' <summary>
        ''' From here the values are thresholds in ascending order. Several members share 102, so
        ''' checking against any one of them is the same comparison, and Enum name lookup for 102
        ''' returns just one of those names.
        ''' </summary>
        QueryWithInputMode = 101
        QueryWithCorrectCellSerialization = 102
        QueryWithEmptyFlag = 102
        QueryWithMemberAccessReadMode = 102
        QueryWithDrillStateExec = 102
        QueryWithDisaggregation = 102
        QueryWithBudgeting = 102
        VarFromVarAttr = 102
        QueryWithIniViewPrio = 103
        StrMemWithEmptyText = 103
        FilterWithSortInfo = 110
        PlanningOnFormulas = 112
        SwitchEnabled = 120
        PlanningOnFormulasWithCalculationHint = 121
        SortingOfExternalVariables = 122
        EasyQuery = 123
        DisaggregationNO2 = 124

        MultidimensionalFAGGR = 125

        CurrentMember = 126

        ODSupport = 127
        ALEAFNODSP_Default = 128
        HanaView = 129

        StructureVariableDynamic = 130

        PlanningOnFormulasFormulaGroupNotDefault = 131

        ''' <summary>
        ''' One above the highest feature value, 131, so every other member compares lower than it.
        ''' </summary>
        MaxVersion = 132
    End Enum

#End Region

    ''' <summary>
    ''' Members are numbered from 0 in declaration order and serve as positions in
    ''' mLocalImages.LocalImageList, so their order has to match that list: Aggregated is 0, Add is
    ''' 8, Switch is 41 and Inverse 42. Inserting or moving a member shifts every later number and
    ''' makes ImageIndex pick a different local image.
    ''' </summary>
    Private Enum LocalIconIndex
        Aggregated
        Rows
        Columns
        Attribute

        ' modifiers
        [Shared]
        Checked
        FilterState
        FilterSpace

        ' operations
        Add

        ' actions
        BWDelete
        BWLoeschen
        BWNeu
        BWOpen
        BWUndo
        BWRedo
        BWCut
        BWCopy
        BWPaste
        BWSave
        BWSaveAs
        BWSearch
        BWSearchNext
        BWHelp
        BWCheck
        BWPreview

        ' views
        BWCells
        BWConditions
        BWDocuments
        BWExceptions
        BWFilter
        BWMessages
        BWQueryView
        BWProperties
        BWStructures
        BWWhereUsed
        BWSearchResults
        BWTabularView
        BWTasks
        BWTechnicalNames

        BWPropertiesQuery
        BWSaveAll

        Switch
        Inverse
    End Enum
End Class

''' <summary>
''' Bit flags; each level needs the ones below it (QDbElement.IsUseAllowed). Display is 2 and Edit is
''' 8, as QDbSelectionLine compares AccessAchieved with bare numbers (> 2 where QDBRANGE writes
''' > Display, &lt; 8 where QDBRANGE writes &lt; Change). Nil (not yet granted) stays below None.
''' </summary>
<Flags()> Friend Enum QDeAccess As Integer
	Nil = 0
	None = 1
	Display = 2
	Selection = 2
	MinimumRequired_Comp = 2
	Use = 4
	Edit = 8
	Change = 8
	ChangeProtected = 8
	Update = 8
	Text = 8
	Delete = 16
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mAggregationType. NotDefined is the blank code; None is the
''' -1 that IndexOf gives for an unknown code; OnlySummation has no code.
''' </summary>
Friend Enum QDeAggregationType As Integer
	None = -1
	Nil = 0
	NotDefined = 0
	Summation = 1
	NO2 = 5
	OnlySummation = 17
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mAreaType: NIL ROW COL CEL AGG FIX REP VAR FLT ATR QVR EXC
''' CON DYN ERR SHT SOB DOC, then I01 to I16 for the areas of this program only. FilterSpace
''' reads the static (FIX) and FilterState the dynamic (DYN) filter entries.
''' </summary>
Friend Enum QDeAreaType As Integer
	Nil = 0
	Row = 1
	Column = 2
	CellNormal = 3
	Aggregated = 4
	FilterSpace = 5
	Report = 6
	Variable = 7
	Filter = 8
	Attribute = 9
	QueryVariable = 10
	Exception = 11
	Condition = 12
	FilterState = 13
	Message = 14
	Sheet = 15
	Documents = 17
	InfoProvider = 18
	Flat = 19
	CellExternal = 20
	WhereUsedInfo = 21
	PropertySelector = 22
	FormulaEdit = 23
	FormulaGroup = 24
	FormulaOperands = 25
	FormulaOperators = 26
	SelectionDetail = 27
	SelectionInfoProvider = 28
	SelectionInfoProviderKeyfigure = 29
	ConditionEdit = 30
	ExceptionEditAlert = 31
	ExceptionEditRestriction = 32
	CompoundInfo = 33
	DebugView = 34
End Enum

Friend Enum QDeAssistantLabelStyle As Integer
	Nil = 0
	Header = 1
	Paragraph = 2
	Link = 3
	Custom = 4
End Enum

Friend Enum QDeAssistantPage As Integer
	Nil = 0
	Start = 1
	QueryView = 2
	Filter = 3
	MessageHelp = 4
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToAxis).
''' </summary>
Friend Enum QDeAxis As Integer
	Nil = 0
End Enum

''' <summary>
''' Compared with QDgCapabilities.B4HanaMode: mode 0 is the one in which QDbElement keeps every
''' element at Display, and the check gives message 65 for it.
''' </summary>
Friend Enum QDeB4HanaMode As Integer
	Classic = 0
End Enum

''' <summary>
''' The number of states the variable button offers.
''' </summary>
Friend Enum QDeButtonStatesAllowed As Integer
	One = 1
	Two = 2
	Three = 3
End Enum

''' <summary>
''' Read and written as the plain number in CELLTP (QDgEnum.ToCellType).
''' </summary>
Friend Enum QDeCellType As Integer
	Redefine = 1
	Deleted = 2
	Mark = 3
	External = 4
End Enum

''' <summary>
''' The result of rszxComponentAuthtyCheck, which QDbCommandNewVariable keeps as an Integer: 0 lets
''' the command run.
''' </summary>
Friend Enum QDeCheckVarAuthty As Integer
	CheckOk = 0
End Enum

''' <summary>
''' QDgGlobal.ToCommandAllowed only raises a result: Nil (nothing said yet) &lt; AskArea &lt; Yes &lt; No,
''' and a wanted value above Yes becomes No.
''' </summary>
Friend Enum QDeCommandAllowed As Integer
	Nil = 0
	NoReason = 0
	AskArea = 1
	Yes = 2
	No = 3
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToCompoundState).
''' </summary>
Friend Enum QDeCompoundState As Integer
	CompoundedNormal = 1
End Enum

''' <summary>
''' Read with an offset of one from QDgEnum.mDecimalPlaces: the blank code is -1.
''' </summary>
Friend Enum QDeDecimalPlaces As Integer
	Nil = -1
End Enum

Friend Enum QDeDefaultStyles As Integer
	None = 0
	Box = 1
	Custom = 2
End Enum

Friend Enum QDeDescriptionType As Integer
	Text = 0
	ObjectName = 1
	ButtonText = 2
	dtButtonText = 3
	Tooltip = 4
	StatusBar = 5
	MenuBar = 6
	ViewText = 7
	EditorTitle = 8
	EditorDisplayTitle = 9
	LastChanged = 10
	PropertySelector = 11
	SaveCommandText = 12
	SaveAsCommandText = 13
	TaskBarDescription = 14
	TaskBarDetails = 15
	TaskBarNameAndText = 16
	UndoRedoList = 17
	Assistant = 18
End Enum

''' <summary>
''' QDuPropPageStructureMember starts at 0 (no element seen yet).
''' </summary>
Friend Enum QDeDisaggregationAllElements As Integer
	NormalDisaggregation = 1
	DisaggregationNO2Only = 2
	Conflict = 3
End Enum

''' <summary>
''' Index of the blank code in QDgEnum.mDisplayResult ("D", "", "C", "U").
''' </summary>
Friend Enum QDeDisplayResult As Integer
	Nil = 1
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mDrillstate ("", "L", "C", "E").
''' </summary>
Friend Enum QDeDrillstate As Integer
	Nil = 0
	Leaf = 1
	Compressed = 2
	Expanded = 3
End Enum

Friend Enum QDeEditBoxReadOnly As Integer
	AsControl = 0
	Always = 1
	Never = 2
End Enum

Friend Enum QDeEditPosition As Integer
	undefined = 0
	before = 1
	[on] = 2
	after = 3
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mElementType: "" REP STR SEL CKF RKF VAR SOB FML ATR FLT CON
''' EXC CHA CEL STM SHT DIM STI CEI. A drilldown is the characteristic (CHA) subtype; FlatMode
''' has no code.
''' </summary>
Friend Enum QDeElementType As Integer
	Nil = 0
	Query = 1
	[Structure] = 2
	Selection = 3
	CalculatedKeyfigure = 4
	RestrictedKeyfigure = 5
	Variable = 6
	Formula = 8
	Attribute = 9
	Filter = 10
	Condition = 11
	Exception = 12
	Drilldown = 13
	Cell = 14
	StructureMember = 15
	Sheet = 16
	Dimension = 17
	FormulaInverse = 18
	CellInverse = 19
	FlatMode = 20
End Enum

''' <summary>
''' Space and State are bits and Both holds the two (QDbSelection tests them with And). The
''' number is the SOTP code. A blank code (0) is Nil; FilterOff, the state before any SOTP was
''' read, and As30, written when a line has neither, are the same 0.
''' </summary>
<Flags()> Friend Enum QDeFilterType As Integer
	Nil = 0
	FilterOff = 0
	As30 = 0
	Space = 1
	State = 2
	Both = 3
End Enum

Friend Enum QDeFontSizeType As Integer
	Nil = 0
	Small = 1
	Large = 2
	Custom = 3
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mFormulaCollision ("", "0" ... "3").
''' </summary>
Friend Enum QDeFormulaCollision As Integer
	Nil = 0
End Enum

Friend Enum QDeFormulaComplexity As Integer
	Nil = 0
	Assignment = 1
	BasicOperands = 2
	Complex = 3
End Enum

''' <summary>
''' Read with an offset of one from QDgEnum.mHidden ("-", "", "Y", "X"): the blank code is 0.
''' </summary>
Friend Enum QDeHidden As Integer
	Nil = 0
End Enum

Friend Enum QDeImageModifier As Integer
	Unmodified = 0
	Greyscale = 1
	SemitransparentLight = 2
	SemitransparentMedium = 3
	SemitransparentDark = 4
End Enum

Friend Enum QDeInfoObjectFilter As Integer
	All = 0
	InDimensions = 1
End Enum

''' <summary>
''' Values up to 12 are the indexes of QDgEnum.mInfoObjectTypes: "" CHA KYF TIM DPA VER UNI ATR MTA
''' STR CKF RKF VAR. The folders of the InfoProvider tree have no code.
''' </summary>
Friend Enum QDeInfoObjectType As Integer
	Nil = 0
	Characteristic = 1
	KeyFigure = 2
	Time = 3
	DataPackage = 4
	Unit = 6
	Attribute = 7
	Meta = 8
	CalculatedKeyFigures = 10
	RestrictedKeyFigures = 11
	Variable = 12
	StructuresRecent = 13
	StructuresKeyfigure = 14
	StructuresNonKeyfigure = 15
	SheetsRecent = 16
	SheetsOneDimension = 17
	SheetsTwoDimension = 18
	FilterRecent = 19
	FilterAll = 20
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mInternalAbapType ("", "C", "D" ...).
''' </summary>
Friend Enum QDeInternalAbapType As Integer
	Nil = 0
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mKeyFigureType: "" AMO QUA NUM INT FLO DAT TIM A_Q.
''' </summary>
Friend Enum QDeKeyFigureType As Integer
	Nil = 0
	Unit = 1
	Quantity = 2
	UnitOrQuantity = 8
End Enum

''' <summary>
''' The user setting LaunchHelp: 1 opens help outside (QDbCommandHelp).
''' </summary>
Friend Enum QDeLauchHelp As Integer
	Internal = 0
	External = 1
End Enum

''' <summary>
''' The user setting Layout: 0 is the first layout of the options dialog.
''' </summary>
Friend Enum QDeLayout As Integer
	[Default] = 0
	QD3xStyle = 1
End Enum

Friend Enum QDeLayoutDirection As Integer
	None = 0
	Horizontal = 1
	Vertical = 2
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mLocalAggregationType ("", "C", "G" ...).
''' </summary>
Friend Enum QDeLocalAggregationType As Integer
	Nil = 0
End Enum

''' <summary>
''' Read and written as the plain number in the LOWFLAG/HIGHFLAG columns; the blank code is Nil.
''' </summary>
Friend Enum QDeLowHighFlag As Integer
	Nil = 0
	Value = 1
	UID = 2
	Variable = 3
	InfoObject = 4
	Constant = 5
End Enum

''' <summary>
''' Numbers of the local messages in QDbMessage: 21 "Component '&amp;1' already exists", 35 "&amp;1 is
''' not a number".
''' </summary>
Friend Enum QDeMessageNumber As Integer
	ERR_ELEMENT_TECHNAME_EXISTS = 21
	ERR_ENTERED_VALUE_NO_INTEGER = 35
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mErrorType ("S", "I", "W", "E", "A"); a blank type is the -1
''' of IndexOf (None). Discrete has no code.
''' </summary>
Friend Enum QDeMessageType As Integer
	None = -1
	Success = 0
	Information = 1
	Warning = 2
	[Error] = 3
	Abort = 4
	Discrete = 5
End Enum

Friend Enum QDeMode As Integer
	[Single] = 0
	Flat = 1
	FlatWithRoot = 2
	Deep = 3
	FromOtherCopy = 4
	CellExtBelow = 5
End Enum

Friend Enum QDeMultiselect As Integer
	NoSelectNeeded = 0
	Singleselect = 1
	Multiselect = 2
	Simulate = 3
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToNavigationMode).
''' </summary>
Friend Enum QDeNavigationMode As Integer
	Free = 0
	NotAllowed = 1
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mNormalizationType ("", "C", "G", "R").
''' </summary>
Friend Enum QDeNormalizationType As Integer
	Nil = 0
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mOperandFlag: "" B K H C V I O T.
''' </summary>
Friend Enum QDeOperandFlag As Integer
	Nil = 0
	BaseKeyfigure = 1
	Constant = 2
	HelpLine = 3
	InfoObject = 4
	Variable = 5
	Formula = 6
	[Operator] = 7
	Token = 8
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mOpt: "" EQ NE BT NB LT LE GT GE CP NP AL ....
''' </summary>
Friend Enum QDeOpt As Integer
	Nil = 0
	Equal = 1
	NotEqual = 2
	Between = 3
	NotBetween = 4
	Less = 5
	LessEqual = 6
	Greater = 7
	GreaterEqual = 8
	Pattern = 9
	All = 11
End Enum

Friend Enum QDeParameterSelection As Integer
	Nil = 0
	Standard = 1
	Parameter = 2
	Multi = 3
	Interval = 4
	[Single] = 5
	SelectOne = 6
	SingleValue = 7
	SingleValueWithoutExcludes = 8
	Range = 9
	Value = 10
End Enum

''' <summary>
''' Bit flags, one for each context menu group: the values are the IDs of the oParentBarContext...
''' groups in QDfMain, which QDbCommandManager.CalculateContextMenu merges by bit.
''' </summary>
<Flags()> Friend Enum QDePopupMenu As Integer
	Nil = 0
	Clipboard = &H1
	[Structure] = &H2
	Variable = &H4
	Filter = &H8
	Range = &H10
	StructureMember = &H20
	Message = &H40
	RowsColsArea = &H80
	EditElement = &H100
	CellNew = &H200
	CalculatedNew = &H400
	RestrictedNew = &H800
	InsertToken = &H1000
	NewCondition = &H4000
	NewException = &H8000
	SaveElement = &H10000
	DeleteToken = &H20000
	Document = &H40000
End Enum

''' <summary>
''' Priority slots of the structure member properties, 0 to 9 here and 10 to 12 in
''' QDePrioProperties2, as the properties' PrioIndex gives them (NumberScale 0, CurConvType 3 ...).
''' </summary>
Friend Enum QDePrioProperties As Integer
	NumberScale = 0
	DecimalPlaces = 1
	TargetCur = 2
	CurConvType = 3
	SignInversion = 4
	Highlight = 5
	FmlCollsn = 6
	Plevel = 7
	Cumulated = 8
	LocalAggregation = 9
End Enum

Friend Enum QDePrioProperties2 As Integer
	Inputable = 10
	UnitConvType = 11
	Disaggregation = 12
End Enum

Public Enum QDeProtocolEntryType As Integer
	Info = 0
	Success = 1
	Failed = 2
	TestArea = 3
	TestClass = 4
	TestMethod = 5
	TestSummary = 6
End Enum

''' <summary>
''' Above, Below and OnItem are bits, tested with And and handed on as the tree's drop positions.
''' The zone layouts of QDuHeaderTree are their sums: TopThird is above or on, BottomThird on or
''' below, UpperLowerHalf above or below, UpperLowerThird all three. DropIn and Append drop onto a
''' node. Delete and SameObject are answers of their own.
''' </summary>
<Flags()> Friend Enum QDeRelativePositions As Integer
	Nil = 0
	Above = 1
	Below = 2
	AboveAndBelow = 3
	UpperLowerHalf = 3
	OnItem = 4
	DropIn = 4
	Append = 4
	TopThird = 5
	OnAndBelow = 6
	BottomThird = 6
	All = 7
	UpperLowerThird = 7
	Delete = 8
	SameObject = 16
	SameObjectAttribute = 20
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToResultPosition).
''' </summary>
Friend Enum QDeResultPosition As Integer
	Nil = 0
End Enum

''' <summary>
''' Read with an offset of one from QDgEnum.mScalingFactor: the blank code is -1.
''' </summary>
Friend Enum QDeScalingFactor As Integer
	Nil = -1
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToSelectionMode).
''' </summary>
Friend Enum QDeSelectionMode As Integer
	Free = 0
	NotAllowed = 1
	CellUnique = 2
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToSelectionType).
''' </summary>
Friend Enum QDeSelectionType As Integer
	Nil = 0
	Range = 1
	Node = 2
	SelectOption = 3
	PreQuery = 4
	PrecalculatedTable = 5
	BasicKeyfigure = 6
	RestrictedKeyfigure = 7
	CalculatedKeyfigure = 8
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mSign ("", "I", "E").
''' </summary>
Friend Enum QDeSign As Integer
	Nil = 0
	Include = 1
	Exclude = 2
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToSignPresentation).
''' </summary>
Friend Enum QDeSignPresentation As Integer
	Nil = 0
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mSortBy ("", "K", "T").
''' </summary>
Friend Enum QDeSortBy As Integer
	Nil = 0
End Enum

''' <summary>
''' Values are the indexes of QDgEnum.mSortDirection ("", "A", "D").
''' </summary>
Friend Enum QDeSortDirection As Integer
	Nil = 0
	Ascending = 1
	Descending = 2
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToSuppressZeros).
''' </summary>
Friend Enum QDeSuppressZeros As Integer
	Nil = 0
End Enum

''' <summary>
''' Keys of the hashed tables that QDbElement adds beside the server tables.
''' </summary>
Friend Enum QDeTableName As Integer
	HashedEltDir = 0
	HashedSelect = 1
	HashedEltXRef = 2
	WhereUsed = 3
	StrMemChildMembers = 4
	StrMemPrio = 5
End Enum

''' <summary>
''' Text to UID index the technical name commands and follow the user setting (0 Text, 1 KeyText,
''' 2 TextKey, 3 Key, QDfOptions); the toggle cycles from 0 to Key or UID. Nil stands for the
''' global setting.
''' </summary>
Friend Enum QDeTechnicalNamePresentation As Integer
	Nil = -1
	Text = 0
	KeyText = 1
	TextKey = 2
	Key = 3
	UID = 4
End Enum

''' <summary>
''' Read and written as the plain number (QDgEnum.ToThreeState).
''' </summary>
Friend Enum QDeThreeState As Integer
	Inherited = 0
	[True] = 1
	[False] = 2
End Enum

Friend Enum QDeToDisplayResult As Integer
	Display = 0
	NoDetails = 1
	NoDisplay = 2
	Suppress = 3
	Dispose = 4
End Enum

Friend Enum QDeVariableType As Integer
	BEx = 0
	Characteristic = 1
	Text = 2
	Formula = 3
	Cell = 4
	SingleSelection = 5
	MultipleSelection = 6
	HierarchySelection = 7
	HierarchyNode = 8
	ExitVariable = 9
End Enum

''' <summary>
''' Members carry explicit values, so reordering or inserting members does not renumber existing
''' ones.
''' </summary>
Friend Enum QDeValueVisibilityFromAuthority As Integer
	Nil = 0
	Display = 1
	Hidden = 2
	Unauthorized = 3
End Enum

Friend Enum QDeVerticalAlignment As Integer
	Top = 0
	Middle = 1
	Bottom = 2
End Enum

Friend Enum QDeViewOpenMode As Integer
	Toggle = 0
	Open = 1
	Close = 2
End Enum

Friend Enum QDeWhereUsedType As Integer
	ProtocolRoot = 0
	RootInternal = 1
	RootExternal = 2
	UsedNodeInternal = 3
	UsingNodeInternal = 4
	UsedNodeExternal = 5
	UsingNodeExternal = 6
End Enum

Friend Structure QDsLocalAggregation
	Public OnResult As Integer
	Public OnItems As QDeLocalAggregationType
	Public Cumulated As Boolean
	Public WithSubResults As Boolean
	Public Axis As QDeAxis
End Structure

''' <summary>
''' New members need an unused explicit number, because existing values do not change when
''' members are reordered.
''' </summary>
Friend Enum QueryChangedWith As Integer
	BEx_QueryDesigner = 0
	WebItem4AdHocQueryDesign = 1
	DesignPlanningSelectionObject = 2
	ActivateSAPContent = 3
	FunctionRSZ_DB_ELT_COPY_INTO_OBJVERS = 4
	ProgramCOMPONENT_RESTORE = 5
	Transport = 6
	TransientElementRequiresProcessing = 7
	JavaQueryDesigner = 8
End Enum

''' <summary>
''' Texts that several places show under one name; QDgGlobal.TextPool(entry) gives each its key and
''' default. Command_Delete is the Delete command's own text (QDbCommandDelete.Init: "011").
''' </summary>
Friend Enum QDgTextPoolEntry As Integer
	Command_Delete = 0
End Enum

''' <summary>
''' Members carry explicit values, so reordering or inserting members does not renumber existing
''' ones.
''' </summary>
Friend Enum QDeValueVisibilityFromAuthority As Integer
	Nil = 0
	Display = 1
	Hidden = 2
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

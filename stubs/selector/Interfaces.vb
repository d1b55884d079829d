' Stands in for the interfaces of the maker's value selector library (namespace
' com.sap.bi.et.selector.api): the metadata provider that the program implements
' (QDbSelectorMetaDataProvider), the values, variables and variable editor it hands over, and the
' selected values the selector returns. Members as the program implements and calls them.
Namespace com.sap.bi.et.selector.api

    Public Interface ISelTexts
        Property LongText() As String
        Property MediumText() As String
        Property ShortText() As String
    End Interface

    ''' <summary>
    ''' One value of a characteristic (QDbValue).
    ''' </summary>
    Public Interface ISelSelectionValue
        Inherits ISelTexts
        Function AttributeKey(ByVal iAttributeName As String) As String
        Function AttributeText(ByVal iAttributeName As String) As String
        Property Children() As ISelSelectionValues
        Property TechName() As String
    End Interface

    ''' <summary>
    ''' The values of a characteristic (QDcValue).
    ''' </summary>
    Public Interface ISelSelectionValues
        Sub Add(ByVal iSelectionValue As ISelSelectionValue)
        Function Contains(ByVal iKey As String) As Boolean
        ReadOnly Property Count() As Integer
        Function CreateSelectionValues() As ISelSelectionValues
        Default ReadOnly Property Item(ByVal iIndex As Integer) As ISelSelectionValue
        Default ReadOnly Property Item(ByVal iKey As String) As ISelSelectionValue
        Sub Remove(ByVal iSelectionValue As ISelSelectionValue)
    End Interface

    ''' <summary>
    ''' A variable (QDbVariable).
    ''' </summary>
    Public Interface ISelVariable
        ReadOnly Property LongText() As String
        ReadOnly Property ParameterSelection() As SELTParameterSelection
        ReadOnly Property TechName() As String
        ReadOnly Property Uid() As String
        ReadOnly Property VariableType() As SELTVariableType
        ReadOnly Property IsContextFree() As Boolean
        ReadOnly Property IsDate() As Boolean
        ReadOnly Property IsVersion() As Boolean
    End Interface

    ''' <summary>
    ''' The variables of a characteristic (QDcVariable).
    ''' </summary>
    Public Interface ISelVariables
        Function Add(ByVal iVariable As ISelVariable) As Boolean
        Function Contains(ByVal iKey As String) As Boolean
        Default ReadOnly Property Item(ByVal iIndex As Integer) As ISelVariable
        Default ReadOnly Property Item(ByVal iKey As String) As ISelVariable
        Sub Clear()
        ReadOnly Property Count() As Integer
        Function CreateVariables() As ISelVariables
    End Interface

    ''' <summary>
    ''' Creates, edits and deletes variables for the selector (QDbSelectorVariableEditor).
    ''' </summary>
    Public Interface ISelVariableEditor
        Sub SetRestrictions(ByVal iSingleValuesOnly As Boolean, ByVal iIntervalsOnly As Boolean)
        Function newVariable(ByVal iType As SELTVariableType, Optional ByVal iInfoObjName As String = "", Optional ByVal iContextQDIsFilterArea As Boolean = False) As Boolean
        Function editVariableByName(ByVal iVarName As String) As Boolean
        Function editVariableByUID(ByVal iVarUID As String) As Boolean
        Function deleteVariableByName(ByVal iVarName As String) As Boolean
        Function deleteVariableByUID(ByVal iVarUID As String) As Boolean
        Sub getEditorResult(ByRef eVarUID As String, ByRef eVarName As String, ByRef eVarType As SELTVariableType,
                            ByRef eVarText As String, ByRef eIsContextFree As Boolean,
                            ByRef eParameterSelection As SELTParameterSelection,
                            ByRef eIsDate As Boolean, ByRef eIsVersion As Boolean)
    End Interface

    ''' <summary>
    ''' The characteristic the selector works on, as a provider fills and reads it.
    ''' </summary>
    Public Interface ISelInfoObject
        Property TechName() As String
        Property BaseCharName() As String
        Property LongText() As String
        Property MediumText() As String
        Property ShortText() As String
        Property PresentationType() As SELTPresentation
        Property TextType() As SELTTextType
        Property DisplayType() As SELTDisplayType
        Property ReadMode() As SELTReadMode
    End Interface

    ''' <summary>
    ''' The options of the selection object.
    ''' </summary>
    Public Interface ISelAttribute
        Property AllowExcludeOption() As Boolean
    End Interface

    Public Interface ISelAttributes
    End Interface

    Public Interface ISelSelectionConditions
    End Interface

    Public Interface ISelHierSelectionConditions
    End Interface

    Public Interface ISelHierarchy
    End Interface

    Public Interface ISelHierarchies
    End Interface

    Public Interface ISelHierNodeValue
    End Interface

    Public Interface ISelHierNodeValues
    End Interface

    Public Interface ISelPersonalValues
    End Interface

    ''' <summary>
    ''' A condition of a personal value list (favourites, history).
    ''' </summary>
    Public Class SELPersFilterCondition
    End Class

    ''' <summary>
    ''' One chosen entry: a single value, a range, a variable or a hierarchy. Like the sign and
    ''' operator ("I"/"E", "EQ"/"BT"...) the flags are ABAP codes, the number of a
    ''' SELTLowHighFlag as text: the program passes them to QDgGlobal.CreateValue, whose
    ''' overloads take a flag as String or as the program's own enum.
    ''' </summary>
    Public Interface ISelFullSelectedValue
        Property InfoObjectName() As String
        Property ValueSign() As String
        Property ValueOperator() As String
        Property ValueLowInt() As String
        Property ValueLowExt() As String
        Property ValueLowExtNC() As String
        Property ValueLowText() As String
        Property LowFlag() As String
        Property ShiftLow() As String
        Property ValueHighInt() As String
        Property ValueHighExt() As String
        Property ValueHighExtNC() As String
        Property ValueHighText() As String
        Property HighFlag() As String
        Property ShiftHigh() As String
        Property HierName() As String
        Property HierNameExt() As String
        Property HierText() As String
        Property HierNameFlag() As String
        Property HierVersion() As String
        Property HierVersionExt() As String
        Property HierVersionText() As String
        Property HierVersionFlag() As String
        Property HierDateTo() As String
        Property HierDateToExt() As String
        Property HierDateToText() As String
        Property HierDateToFlag() As String
        Property TempHierValue() As String
        Property TempHierFlag() As String
    End Interface

    ''' <summary>
    ''' The chosen entries, in order.
    ''' </summary>
    Public Interface ISelFullSelectedValues
        Inherits IEnumerable
        Function CreateSelectedValue() As ISelFullSelectedValue
        Sub Add(ByVal iValue As ISelFullSelectedValue)
        Sub Clear()
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal iIndex As Integer) As ISelFullSelectedValue
    End Interface

    ''' <summary>
    ''' The source of a characteristic's metadata, values and variables (the program's
    ''' QDbSelectorMetaDataProvider).
    ''' </summary>
    Public Interface ISelGetMetaData
        Function LoadInfoObject(ByVal iInfoObjectName As String, ByVal cInfoObject As ISelInfoObject) As SELTProcessResult
        Function LoadHierarchies(ByVal iInfoObjectName As String, ByVal cHierarchies As ISelHierarchies) As SELTProcessResult

        ReadOnly Property SupportsValues() As SELTSupport
        Sub LoadValues(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As ISelSelectionConditions, ByVal iSelectedAttributes As ISelAttributes, Optional ByVal iReturnValues As Boolean = False)
        ReadOnly Property Values() As ISelSelectionValues
        Sub BindValues(ByVal cDataGrid As System.Windows.Forms.DataGrid, ByVal iInfoObject As ISelInfoObject)
        Function FetchValues(ByVal iInfoObjectName As String) As Boolean
        Function MergeValues() As Boolean
        ReadOnly Property SupportsThreading() As Boolean

        ReadOnly Property SupportsVariables() As SELTSupport
        Function CreateNewVariable() As ISelVariable
        Sub LoadVariables(ByVal iInfoObject As ISelInfoObject)
        ReadOnly Property Variables() As ISelVariables

        ReadOnly Property SupportsFavourites() As SELTSupport
        Sub LoadFavourites(ByVal cInfoObject As ISelInfoObject, ByVal iSelConditions() As SELPersFilterCondition, Optional ByVal iValueSetType As String = "F")
        Sub SaveFavourites(ByVal iInfoObject As ISelInfoObject, Optional ByVal iValueSetType As String = "F")
        Sub SaveUserFavourites(ByVal iInfoObject As ISelInfoObject, ByVal iPersonalValues As ISelPersonalValues, ByVal iValueSetId As String, ByVal iValueSetText As String)
        Sub DeleteFavourites(ByVal iInfoObject As ISelInfoObject, ByVal iDeleteValues As ISelPersonalValues, Optional ByVal iValueSetType As String = "F", Optional ByVal iValueSetId As String = Nothing)
        ReadOnly Property Favourites() As ISelPersonalValues
        Function LoadFavouriteChildren(ByVal cInfoObject As ISelInfoObject, ByVal iSelConditions() As SELPersFilterCondition, ByVal iValueSetId As String) As ISelPersonalValues

        ReadOnly Property SupportsHistory() As SELTSupport
        Sub LoadHistory(ByVal cInfoObject As ISelInfoObject, ByVal iSelConditions() As SELPersFilterCondition, Optional ByVal bFlagAllowContainsPattern As Boolean = False)
        Sub SaveHistory(ByVal iInfoObject As ISelInfoObject)
        ReadOnly Property History() As ISelPersonalValues
        ReadOnly Property SupportsHierHistory() As SELTSupport
        ReadOnly Property HierHistory() As ISelPersonalValues
        Sub LoadHierHistory(ByVal cInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy, ByVal iSelConditions() As SELPersFilterCondition)
        Sub SaveHierHistory(ByVal iInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy)

        ReadOnly Property SupportsSettings() As SELTSupport
        Sub LoadSettings(ByVal cInfoObject As ISelInfoObject)
        Sub SaveSettings(ByVal iInfoObject As ISelInfoObject)

        ReadOnly Property SupportsAttributes() As SELTSupport
        ReadOnly Property SupportsSearch() As SELTSupport
        Sub LoadSearchResults(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As ISelSelectionConditions, ByVal iSelectedAttributes As ISelAttributes, Optional ByVal iReturnValues As Boolean = False)
        ReadOnly Property SearchResults() As ISelSelectionValues

        ReadOnly Property SupportsHierNodes() As SELTSupport
        ReadOnly Property HierNodeValues() As ISelHierNodeValues
        Sub LoadChildNodes(ByVal iInfoObject As ISelInfoObject, ByVal cParentNode As ISelHierNodeValue, ByVal iSelectionConditions As ISelSelectionConditions, Optional ByVal iHierarchy As ISelHierarchy = Nothing)
        Sub LoadHierNodes(ByVal iInfoObject As ISelInfoObject, ByVal iHierachy As ISelHierarchy, ByVal iSelectionConditions As ISelSelectionConditions, Optional ByVal iReturnValues As Boolean = False, Optional ByVal iWithRestNodes As Boolean = False)
        ReadOnly Property SupportsHierSearch() As SELTSupport
        ReadOnly Property HierSearchResults() As ISelSelectionValues
        Sub LoadHierSearchResults(ByVal iInfoObject As ISelInfoObject, ByVal iSelectionConditions As ISelHierSelectionConditions, ByVal iSelectedAttributes As ISelAttributes, ByVal iHierarchy As ISelHierarchy)

        ReadOnly Property SupportsValidations() As SELTSupport
        Sub ValidateHierSelections(ByVal iInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy, ByRef iSelValues As ISelFullSelectedValues)
        Sub ValidateInputString(ByVal iStringValue As String, ByVal iInfoObject As ISelInfoObject, ByVal iHierarchy As ISelHierarchy, ByRef eSelValues As ISelFullSelectedValues, ByRef eErrorValues As ISelFullSelectedValues, ByRef eErrorString As String)
        Sub ValidateVariableValues(ByVal iVariables As ISelVariables, ByVal iInfoObject As ISelInfoObject, ByRef eSelValues As ISelFullSelectedValues)
        Sub GetValuesForVariables(ByVal iInfoObject As ISelInfoObject, ByVal iVariables As ISelVariables, ByRef eSelValues As ISelFullSelectedValues)
        ReadOnly Property SupportsContextFreeVariableConversion() As SELTSupport
    End Interface

End Namespace

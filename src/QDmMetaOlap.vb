' Defines small metadata objects, each a QDmMetaBase subclass tied to one info-object name
' constant and obtained through its shared Create function. Create first asks the global
' QDgGlobal.InfoObjects registry for that name and constructs a new instance only when the lookup
' gives Nothing, then checks the type before casting. Most classes override LoadValues: when the
' base load returns False they add hard-coded keys with texts from QDgGlobal.TextPool and set
' Values.Loaded, so later calls return the cached list. Some classes only set base flags in the
' constructor and leave values to the base class. The sort-object list depends on an assigned
' drilldown, and the translation types put a blank entry first.
Imports com.sap.bi
Imports com.sap.bi.et.Communication

'--- Sort ------------------------------------------------------------------------------------

Friend Class QDmSortObject
    Inherits QDmMetaBase

    ''' <summary>
    ''' Registry key under which Create looks for a shared instance; the same constant goes to the
    ''' base constructor and is returned by InfoObjectName, so all three stay in step.
    ''' </summary>
    Private Const cInfoObjectName As String = "1SORT_OBJECT"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Protected, so callers go through Create; the drilldown starts unset, which makes LoadValues
    ''' offer only the AS_IN_QUERY entry until Drilldown is assigned.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        mDrilldown = Nothing
    End Sub

    ''' <summary>
    ''' Reuses whatever QDgGlobal.InfoObjects holds under 1SORT_OBJECT and builds a fresh object
    ''' only when the lookup gives Nothing; CreateTypeCheck receives the expected type before the
    ''' CType cast, which would throw InvalidCastException for an entry of another class.
    ''' </summary>
    Public Shared Function Create() As QDmSortObject
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmSortObject
        End If
        CreateTypeCheck(result, GetType(QDmSortObject))
        Return CType(result, QDmSortObject)
    End Function

    ''' <summary>
    ''' Builds the sort choices only when the base load returns False: AS_IN_QUERY first, then, when
    ''' a drilldown with a characteristic is set, the characteristic's own name and one entry per
    ''' attribute. For a characteristic with two attributes the list holds four entries. The value
    ''' returned is Values.Loaded, not the base result.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("AS_IN_QUERY", QDgGlobal.TextPool("420", "As in Query"))
            ' Both checks are needed because a drilldown may be set without a characteristic;
            ' AndAlso stops before the second member access when the drilldown is Nothing.
            If Not mDrilldown Is Nothing AndAlso Not mDrilldown.Characteristic Is Nothing Then
                CreateValue(mDrilldown.Characteristic.Name.Value, mDrilldown.Characteristic.Text.ValueResolvedPlain)
                Dim attribute As QDbAttributeMeta
                ' Runs before the loop, so the Attributes collection is enumerated only after
                ' GetAttributes(False) has been called on the same characteristic.
                mDrilldown.Characteristic.GetAttributes(False)
                For Each attribute In mDrilldown.Characteristic.Attributes
                    CreateValue(attribute.Name, attribute.Text.ValueResolvedPlain)
                Next
            End If
            ' Set only after every entry has been created, so a later LoadValues call sees a
            ' complete list as loaded.
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

    Private mDrilldown As QDbDrilldown
    ''' <summary>
    ''' A different drilldown changes which entries LoadValues builds, so the setter clears
    ''' Values.Loaded to make the next LoadValues run rebuild the list.
    ''' </summary>
    Public Property Drilldown() As QDbDrilldown
        Get
            Return mDrilldown
        End Get
        Set(ByVal Value As QDbDrilldown)
            ' Compares by reference; assigning the same object again leaves the loaded list and
            ' its flag untouched.
            If (mDrilldown Is Value) = False Then
                mDrilldown = Value
                Values.Loaded = False
            End If
        End Set
    End Property

End Class

Friend Class QDmSortType
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1SORT_TYPE"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmSortType
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmSortType
        End If
        CreateTypeCheck(result, GetType(QDmSortType))
        Return CType(result, QDmSortType)
    End Function

    ''' <summary>
    ''' Three fixed sort kinds with single-letter keys S, K and T; each TextPool call is given a
    ''' text id and an English text.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("S", QDgGlobal.TextPool("419", "As selected"))
            CreateValue("K", QDgGlobal.TextPool("214", "Key"))
            CreateValue("T", QDgGlobal.TextPool("121", "Text"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

'--- Translation Type -----------------------------------------------------------------------

Friend Class QDmTranslationTypeCurrency
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CTTNM"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Sets pValuesLocalOnly to False and pLoadOnDemand to True; this class adds no hard-coded
    ''' entries and takes its values from MyBase.LoadValues.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        pValuesLocalOnly = False
        pLoadOnDemand = True
    End Sub

    Public Shared Function Create() As QDmTranslationTypeCurrency
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmTranslationTypeCurrency
        End If
        CreateTypeCheck(result, GetType(QDmTranslationTypeCurrency))
        Return CType(result, QDmTranslationTypeCurrency)
    End Function

    ''' <summary>
    ''' Returns the stored entry when the name is already present and ignores iText, so a repeated
    ''' name never adds a second entry; a new name gets a QDbValueTranslationTypeCurrency added to
    ''' Values with False as the second argument.
    ''' </summary>
    Public Overrides Function CreateValue(ByVal iName As String, ByVal iText As String) As QDbValue
        Dim p As QDbValue
        If Values.Contains(iName) Then
            p = Values.Item(iName)
        Else
            p = New QDbValueTranslationTypeCurrency(Me, iName, iText)
            Values.Add(p, False)
        End If
        Return p
    End Function

    ''' <summary>
    ''' Checks Values.Loaded first and skips the base call once loaded. Unlike the fixed-list
    ''' classes, which fill in when the base returns False, this adds its blank entry only when the
    ''' base returns True; the base result, not Values.Loaded, is returned, and nothing is inserted
    ''' on a False result.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = Values.Loaded
        If result = False Then
            result = MyBase.LoadValues()
            ' The Contains check keeps a repeated load from inserting a second entry with an empty
            ' name; Insert at index 0 places the blank entry ahead of all loaded values.
            If result AndAlso Values.Contains("") = False Then
                Values.Insert(0, New QDbValueTranslationTypeCurrency(Me, "", ""))
            End If
        End If
        Return result
    End Function


End Class

Friend Class QDmTranslationTypeUnit
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1UOMNM"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Same flag settings as the currency translation type; the two classes differ only in their
    ''' info-object name and the QDbValue subclass they create.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        pValuesLocalOnly = False
        pLoadOnDemand = True
    End Sub

    Public Shared Function Create() As QDmTranslationTypeUnit
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmTranslationTypeUnit
        End If
        CreateTypeCheck(result, GetType(QDmTranslationTypeUnit))
        Return CType(result, QDmTranslationTypeUnit)
    End Function

    ''' <summary>
    ''' Mirrors the currency version but creates QDbValueTranslationTypeUnit entries; an existing
    ''' name returns the stored entry unchanged, whatever iText is passed.
    ''' </summary>
    Public Overrides Function CreateValue(ByVal iName As String, ByVal iText As String) As QDbValue
        Dim p As QDbValue
        If Values.Contains(iName) Then
            p = Values.Item(iName)
        Else
            p = New QDbValueTranslationTypeUnit(Me, iName, iText)
            Values.Add(p, False)
        End If
        Return p
    End Function

    ''' <summary>
    ''' Same load rule as the currency translation type: the blank entry goes first only after the
    ''' base load returns True, and the base result is returned.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = Values.Loaded
        If result = False Then
            result = MyBase.LoadValues()
            If result AndAlso Values.Contains("") = False Then
                Values.Insert(0, New QDbValueTranslationTypeUnit(Me, "", ""))
            End If
        End If
        Return result
    End Function

End Class

Friend Class QDmUnit
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0UNIT"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Besides the two flags shared with the translation types, marks that variables exist and that
    ''' the object is not technical; with no LoadValues override its values come from the base
    ''' class.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        pValuesLocalOnly = False
        pLoadOnDemand = True

        pVariablesExist = True
        pIsTechnical = False
    End Sub

    Public Shared Function Create() As QDmUnit
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmUnit
        End If
        CreateTypeCheck(result, GetType(QDmUnit))
        Return CType(result, QDmUnit)
    End Function

End Class


'--- Variable Type ------------------------------------------------------------------------------------

Friend Class QDmVariableType
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1VARIABLE_TYPE"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmVariableType
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmVariableType
        End If
        CreateTypeCheck(result, GetType(QDmVariableType))
        Return CType(result, QDmVariableType)
    End Function

    ''' <summary>
    ''' Five fixed variable types keyed 1 to 5; key 3 reuses text id 121, the same id QDmSortType
    ''' uses for its T entry.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("1", QDgGlobal.TextPool("ZYU", "Characteristic Value"))
            CreateValue("2", QDgGlobal.TextPool("ZYT", "Hierarchy Node"))
            CreateValue("3", QDgGlobal.TextPool("121", "Text"))
            CreateValue("4", QDgGlobal.TextPool("168", "Formula"))
            CreateValue("5", QDgGlobal.TextPool("348", "Hierarchy"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

'--- Template -------------------------------------------------------------------------------------

Friend Class QDmTemplate
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = ""
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmTemplate
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmTemplate
        End If
        CreateTypeCheck(result, GetType(QDmTemplate))
        Return CType(result, QDmTemplate)
    End Function

    ''' <summary>
    ''' Adds one entry whose key and text are the literals Key and Text, not taken from TextPool.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("Key", "Text")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmProcessingType
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1PROCESSING_TYPE"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmProcessingType
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmProcessingType
        End If
        CreateTypeCheck(result, GetType(QDmProcessingType))
        Return CType(result, QDmProcessingType)
    End Function

    ''' <summary>
    ''' Entries are created in the order 5, 1, 3, 4, 6 rather than numeric order, and no entry is
    ''' created for key 2.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("5", QDgGlobal.TextPool("ZYZ", "User Entry or Default Value"))
            CreateValue("1", QDgGlobal.TextPool("ZYY", "Replacement Path"))
            CreateValue("3", QDgGlobal.TextPool("ZYX", "Customer Exit"))
            CreateValue("4", QDgGlobal.TextPool("ZYW", "SAP Exit"))
            CreateValue("6", QDgGlobal.TextPool("ZYV", "Authorization"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

'--- Condition ------------------------------------------------------------------------------------

Friend Class QDmCondition
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CONDITION"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Sets pValuesExist, pVariablesExist and pIsLocal to False; there is no LoadValues override,
    ''' so this class adds no fixed entries.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        pValuesExist = False
        pVariablesExist = False

        pIsLocal = False
    End Sub

    Public Shared Function Create() As QDmCondition
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmCondition
        End If
        CreateTypeCheck(result, GetType(QDmCondition))
        Return CType(result, QDmCondition)
    End Function

End Class

Friend Class QDmDataChange
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DATA_CHANGE"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmDataChange
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmDataChange
        End If
        CreateTypeCheck(result, GetType(QDmDataChange))
        Return CType(result, QDmDataChange)
    End Function

    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            ' The first key is a single space, not an empty string, so it cannot collide with an
            ' empty-name entry; keys 0 to 2 follow it.
            CreateValue(" ", QDgGlobal.TextPool("209", "(default value)"))
            CreateValue("0", QDgGlobal.TextPool("229", "Do not allow data change"))
            CreateValue("1", QDgGlobal.TextPool("231", "Allow data change by planning function"))
            CreateValue("2", QDgGlobal.TextPool("230", "Allow data change by user entry or planning function"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmDisplayResult
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DISPLAY_RESULT"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmDisplayResult
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmDisplayResult
        End If
        CreateTypeCheck(result, GetType(QDmDisplayResult))
        Return CType(result, QDmDisplayResult)
    End Function

    ''' <summary>
    ''' Three fixed choices keyed Z, C and U, created in that order.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("Z", QDgGlobal.TextPool("266", "Always"))
            CreateValue("C", QDgGlobal.TextPool("267", "If more than one entry"))
            CreateValue("U", QDgGlobal.TextPool("268", "Never"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmException
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1EXCEPTION"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Differs from QDmCondition only in setting pVariablesExist to True; values are likewise not
    ''' supplied by this class.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        pValuesExist = False
        pVariablesExist = True

        pIsLocal = False
    End Sub

    Public Shared Function Create() As QDmException
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmException
        End If
        CreateTypeCheck(result, GetType(QDmException))
        Return CType(result, QDmException)
    End Function

End Class

Friend Class QDmFormula
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1FORMULA"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Loads on demand and sets both selection and navigation mode to Free at construction.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)
        pLoadOnDemand = True
        SelectionMode = QDeSelectionMode.Free
        NavigationMode = QDeNavigationMode.Free
    End Sub

    Public Shared Function Create() As QDmFormula
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmFormula
        End If
        CreateTypeCheck(result, GetType(QDmFormula))
        Return CType(result, QDmFormula)
    End Function

    ''' <summary>
    ''' The base FromTable runs first and both modes are then set to Free again, so they end as Free
    ''' whatever the base call assigned.
    ''' </summary>
    Friend Overrides Sub FromTable(ByVal isInfoObject As com.sap.bi.et.Communication.RZX0.RSZ_X_COBPRO, ByVal itCompound As com.sap.bi.et.Communication.RZX0.RSZ_X_IOBJ_CMPTable)
        MyBase.FromTable(isInfoObject, itCompound)
        SelectionMode = QDeSelectionMode.Free
        NavigationMode = QDeNavigationMode.Free
    End Sub

    ''' <summary>
    ''' Marks the list as loaded without adding any entry, so once the base load returns False a
    ''' formula object offers an empty fixed list.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmOperatorGroup
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1OPERATOR_GROUP"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Only pValuesExist is set, to True; there is no LoadValues override, so any entries come from
    ''' the base class.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)

        pValuesExist = True
    End Sub

    Public Shared Function Create() As QDmOperatorGroup
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmOperatorGroup
        End If
        CreateTypeCheck(result, GetType(QDmOperatorGroup))
        Return CType(result, QDmOperatorGroup)
    End Function

End Class

Friend Class QDmResultCols
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1RESULT_COLS"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)

    End Sub

    Public Shared Function Create() As QDmResultCols
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmResultCols
        End If
        CreateTypeCheck(result, GetType(QDmResultCols))
        Return CType(result, QDmResultCols)
    End Function

    ''' <summary>
    ''' Two positions: key 0 for left and key 1 for right.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("0", QDgGlobal.TextPool("252", "Left"))
            CreateValue("1", QDgGlobal.TextPool("253", "Right"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmResultRows
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1RESULT_ROWS"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)

    End Sub

    Public Shared Function Create() As QDmResultRows
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmResultRows
        End If
        CreateTypeCheck(result, GetType(QDmResultRows))
        Return CType(result, QDmResultRows)
    End Function

    ''' <summary>
    ''' Key 0 for top and key 1 for bottom, the same key scheme QDmResultCols uses.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("0", QDgGlobal.TextPool("250", "Top"))
            CreateValue("1", QDgGlobal.TextPool("251", "Bottom"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmSignPresentation
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1SIGN_PRESENTATION"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmSignPresentation
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmSignPresentation
        End If
        CreateTypeCheck(result, GetType(QDmSignPresentation))
        Return CType(result, QDmSignPresentation)
    End Function

    ''' <summary>
    ''' Keys 1 to 3; each text shows the same sample amount in its sign style, so the choice is
    ''' visible in the text itself.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("1", QDgGlobal.TextPool("259", "Pre -123.45"))
            CreateValue("2", QDgGlobal.TextPool("260", "Post 123.45-"))
            CreateValue("3", QDgGlobal.TextPool("261", "Brackets (123.45)"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function
End Class

'-------------------------------------------------------------------------------------------
Friend Class QDmValuePresentationText
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1VALUE_PRESENTATION_TEXT"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmValuePresentationText
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmValuePresentationText
        End If
        CreateTypeCheck(result, GetType(QDmValuePresentationText))
        Return CType(result, QDmValuePresentationText)
    End Function

    ''' <summary>
    ''' STANDARD is created ahead of the numeric keys 0 to 2 for short, medium and long text.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("STANDARD", QDgGlobal.TextPool("441", "Standard"))
            CreateValue("0", QDgGlobal.TextPool("216", "Short text"))
            CreateValue("1", QDgGlobal.TextPool("217", "Medium text"))
            CreateValue("2", QDgGlobal.TextPool("218", "Long text"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

Friend Class QDmValuePresentation
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1VALUE_PRESENTATION"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmValuePresentation
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmValuePresentation
        End If
        CreateTypeCheck(result, GetType(QDmValuePresentation))
        Return CType(result, QDmValuePresentation)
    End Function

    ''' <summary>
    ''' Five fixed display styles keyed 1 to 5; key 4 uses text id 214, the same id QDmSortType uses
    ''' for its K entry.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            CreateValue("1", QDgGlobal.TextPool("211", "Suppress display"))
            CreateValue("2", QDgGlobal.TextPool("212", "Key and text"))
            CreateValue("3", QDgGlobal.TextPool("213", "Text"))
            CreateValue("4", QDgGlobal.TextPool("214", "Key"))
            CreateValue("5", QDgGlobal.TextPool("215", "Text and Key"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

'--- Decimal Places -------------------------------------------------------------------------------------

Friend Class QDmDecimalPlaces
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DECIMAL_PLACES"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmDecimalPlaces
        Dim result As QDbInfoObject
        result = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If result Is Nothing Then
            result = New QDmDecimalPlaces
        End If
        CreateTypeCheck(result, GetType(QDmDecimalPlaces))
        Return CType(result, QDmDecimalPlaces)
    End Function

    ''' <summary>
    ''' Builds ten entries keyed 0 to 9, where the key is the number of decimal places and the text
    ''' shows zero written with that many places.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        Dim result As Boolean
        result = MyBase.LoadValues
        If result = False Then
            ' When number info is available the sample texts are formatted with the backend
            ' culture instead of fixed TextPool strings. For example, n3 applied to 0.0 gives
            ' 0.000 under en-US and 0,000 under de-DE; key 0 stays the literal 0 in every culture.
            If QDgCapabilities.IsNumberInfoAvailable Then
                Dim culture As Globalization.CultureInfo
                culture = QDgGlobal.CultureInfoBackend
                CreateValue("0", "0")
                CreateValue("1", String.Format(culture, "{0:n1}", 0.0))
                CreateValue("2", String.Format(culture, "{0:n2}", 0.0))
                CreateValue("3", String.Format(culture, "{0:n3}", 0.0))
                CreateValue("4", String.Format(culture, "{0:n4}", 0.0))
                CreateValue("5", String.Format(culture, "{0:n5}", 0.0))
                CreateValue("6", String.Format(culture, "{0:n6}", 0.0))
                CreateValue("7", String.Format(culture, "{0:n7}", 0.0))
                CreateValue("8", String.Format(culture, "{0:n8}", 0.0))
                CreateValue("9", String.Format(culture, "{0:n9}", 0.0))
            Else
                ' Fallback texts from TextPool, using a period as decimal separator, with text ids
                ' 197 to 206 in key order.
                CreateValue("0", QDgGlobal.TextPool("197", "0"))
                CreateValue("1", QDgGlobal.TextPool("198", "0.0"))
                CreateValue("2", QDgGlobal.TextPool("199", "0.00"))
                CreateValue("3", QDgGlobal.TextPool("200", "0.000"))
                CreateValue("4", QDgGlobal.TextPool("201", "0.0000"))
                CreateValue("5", QDgGlobal.TextPool("202", "0.00000"))
                CreateValue("6", QDgGlobal.TextPool("203", "0.000000"))
                CreateValue("7", QDgGlobal.TextPool("204", "0.0000000"))
                CreateValue("8", QDgGlobal.TextPool("205", "0.00000000"))
                CreateValue("9", QDgGlobal.TextPool("206", "0.000000000"))
            End If
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function


End Class

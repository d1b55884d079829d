' Stands in for the enumerations of the maker's value selector library (namespace
' com.sap.bi.et.selector.api), written from their callers in the program. Where a caller converts
' a value to or from the program's own numbers, the value says so.
Namespace com.sap.bi.et.selector.api

    ''' <summary>
    ''' The sign of a selection condition; 0 is no sign (QDgEnum.ToSelTSignType returns it for
    ''' other signs).
    ''' </summary>
    Public Enum SELTSignType
        SELT_SIGN_TYPE_INCLUDE = 1
        SELT_SIGN_TYPE_EXCLUDE = 2
    End Enum

    ''' <summary>
    ''' The operator of a selection condition; 0 is no operator (QDgEnum.ToSelTOperatorType).
    ''' </summary>
    Public Enum SELTOperatorType
        SELT_OPERATOR_EQUAL = 1
        SELT_OPERATOR_NOT_EQUAL = 2
        SELT_OPERATOR_GREATER = 3
        SELT_OPERATOR_GREATER_EQUAL = 4
        SELT_OPERATOR_LESS = 5
        SELT_OPERATOR_LESS_EQUAL = 6
        SELT_OPERATOR_BT = 7
        SELT_OPERATOR_NOT_BT = 8
        SELT_OPERATOR_CP = 9
    End Enum

    ''' <summary>
    ''' The kind of a low, high or hierarchy value. The program hands these values to and from
    ''' its own low/high flag (QDgGlobal.GetValueFlag, QDgGlobal.CreateValue: the LOWFLAG codes 0
    ''' none, 1 a value, 3 a variable), so they are its numbers. QDbCommandSelectHierarchyForVar
    ''' writes 0 for no join type and 1 for one (NotSet, SingleValue); QDbCommandSelectHierarchy
    ''' and QDbCommandSelectValues treat Interval and SELT_C_LOWHIGH_VARIABLE alike (a variable's
    ''' value and name), QDbCommandSelectVariable reads a variable's uid under
    ''' VariableCharacteristic.
    ''' </summary>
    Public Enum SELTLowHighFlag
        NotSet = 0
        SingleValue = 1
        SELT_SINGLE_VALUE = 1
        SELT_C_LOWHIGH_ELEM = 1
        VariableCharacteristic = 3
        SELT_VARIABLE = 3
        SELT_C_LOWHIGH_VARIABLE = 3
        Interval = 3
    End Enum

    ''' <summary>
    ''' The type of variables the selector offers. Characteristic to Hierarchy are the program's
    ''' variable type codes that QDbSelectorVariableEditor.NewVariable maps them to ("1" to
    ''' "5"); 0 is none (GetEditorResult). The SELT_REP_ names are the variable kinds of
    ''' QDgEnum.ToSELTVariableType; H is a hierarchy.
    ''' </summary>
    Public Enum SELTVariableType
        Characteristic = 1
        Hierarchynode = 2
        Text = 3
        Formula = 4
        Hierarchy = 5
        H = 5
        SELT_REP_VARIABLE_TYPE_NODE = 2
        SELT_REP_VARIABLE_TYPE_HIER = 5
        SELT_REP_VARIABLE_TYPE_SINGLE = 6
        SELT_REP_VARIABLE_TYPE_MULTIPLE = 7
        SELT_REP_VARIABLE_TYPE_EXIT = 8
    End Enum

    ''' <summary>
    ''' How a variable is filled (QDbVariable maps "P", "I", "M" and the rest); 0 is none.
    ''' </summary>
    Public Enum SELTParameterSelection
        SELT_PARAMSEL_VALUE = 1
        SELT_PARAMSEL_INTERVAL = 2
        SELT_PARAMSEL_MULTIPLE = 3
        SELT_PARAMSEL_TEXT = 4
    End Enum

    ''' <summary>
    ''' How values are shown: key, text or both.
    ''' </summary>
    Public Enum SELTPresentation
        [Default] = 0
        Key = 1
        seSELT_PRE_Key = 1
        Text = 2
        KeyText = 3
        TextKey = 4
    End Enum

    Public Enum SELTPresFormat
        SELT_C_PRES_FORMAT_MIN = 0
    End Enum

    Public Enum SELTTextType
        seSELT_TT_SELECTTEXT = 0
    End Enum

    Public Enum SELTDisplayType
        SELT_DT_UNDEFINED = 0
        SELT_DT_DATE = 1
    End Enum

    ''' <summary>
    ''' How master data is read; NotSet leaves the read mode as it is.
    ''' </summary>
    Public Enum SELTReadMode
        NotSet = 0
        SELT_RM_BASIC = 1
    End Enum

    Public Enum SELTProcessResult
        seSELT_OK = 0
        seSELT_ERROR = 1
    End Enum

    ''' <summary>
    ''' Where a metadata provider serves a feature: not at all, itself, or from the server.
    ''' </summary>
    Public Enum SELTSupport
        seSELT_SUP_NONE = 0
        seSELT_SUP_CLIENT = 1
        seSELT_SUP_SERVER = 2
    End Enum

    ''' <summary>
    ''' How many entries of a kind (single values, ranges, hierarchy nodes) may be chosen.
    ''' </summary>
    Public Enum SELTMultiplicity
        Unknown = 0
        NoValues = 1
        SinleValue = 2
        Multiply = 3
        MULTIPLICITY_EXCLUSIVE = 4
    End Enum

    Public Enum SELTSelectorType
        Standard = 0
        WithoutIntervalOperations = 1
        [Char] = 2
        Parameter = 3
        SINGLE_SELECT = 4
    End Enum

    ''' <summary>
    ''' Who opens the selector.
    ''' </summary>
    Public Enum SELTCaller
        BeforValue = 0
    End Enum

End Namespace

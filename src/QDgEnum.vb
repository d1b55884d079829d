' Translates between the backend's short string codes and the program's enum, Boolean, integer,
' date and time values, in both directions. Each lookup table in the fields lists its codes in the
' order of the matching enum's numeric values. A code therefore becomes an enum through its array
' position, and an enum becomes a code by indexing the same array; a few tables are shifted by one
' so that their first entry maps to -1. Enums stored as plain numbers skip the tables and go
' through Val and CStr instead. A separate group maps sign, operator and variable-type enums onto
' the selector API's types, and the tables are never written after initialization in this class.
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.selector.api
Imports SELT = com.sap.bi.et.selector.api

''' <summary>
''' Static helper class: every member is Shared and the private constructor stops instances, so
''' callers use QDgEnum.ToXxx directly.
''' </summary>
Friend Class QDgEnum

#Region "Field"
    ''' <summary>
    ''' Each table's index equals the numeric value of its enum. The To... lookups use
    ''' Array.IndexOf, so an unknown code yields -1 (or -2 for the offset tables). ToAbap indexes
    ''' the array directly, so an enum value outside 0..Length-1 raises IndexOutOfRangeException.
    ''' Inserting or reordering entries changes the meaning of every stored enum value after that
    ''' position.
    ''' </summary>
    Private Shared mInfoObjectTypes As String() = {"", "CHA", "KYF", "TIM", "DPA", "VER", "UNI", "ATR", "MTA", "STR", "CKF", "RKF", "VAR"}
    ''' <summary>
    ''' ToSign substitutes index 1 ("I") for null or empty input, so it never returns the empty
    ''' entry at index 0.
    ''' </summary>
    Private Shared mSign As String() = {"", "I", "E"}
    ''' <summary>
    ''' ToOpt substitutes "EQ" (index 1) for null or empty input, and ToSelTOperatorType maps only
    ''' some of these operators onto the selector API.
    ''' </summary>
    Private Shared mOpt As String() = {"", "EQ", "NE", "BT", "NB", "LT", "LE", "GT", "GE", "CP", "NP", "AL", "AG", "NA", "HL", "TC", "BC", "TP", "BP", "TS", "BS"}
    Private Shared mAggregationType As String() = {"", "SUM", "MAX", "MIN", "NO1", "NO2", "NOP", "AVG", "AV0", "AV1", "AV2", "CNT", "CN0", "FIR", "LAS", "STD", "VAR"}
    Private Shared mKeyFigureType As String() = {"", "AMO", "QUA", "NUM", "INT", "FLO", "DAT", "TIM", "A_Q"}
    Private Shared mInternalAbapType As String() = {"", "C", "D", "F", "N", "P", "S", "T", "V", "X"}
    Private Shared mElementType As String() = {"", "REP", "STR", "SEL", "CKF", "RKF", "VAR", "SOB", "FML", "ATR", "FLT", "CON", "EXC", "CHA", "CEL", "STM", "SHT", "DIM", "STI", "CEI"}
    ''' <summary>
    ''' Used with an offset of one: the empty code at index 0 maps to enum value -1 and "0" at index
    ''' 1 maps to 0, so for the digit codes the enum value equals the digit.
    ''' </summary>
    Private Shared mScalingFactor As String() = {"", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"}
    ''' <summary>
    ''' Same layout and offset as mScalingFactor but read only by the decimal-places converters;
    ''' editing one table does not affect the other.
    ''' </summary>
    Private Shared mDecimalPlaces As String() = {"", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"}
    Private Shared mFormulaCollision As String() = {"", "0", "1", "2", "3"}
    ''' <summary>
    ''' Offset table like mScalingFactor: "-" maps to -1, "" to 0, "Y" to 1 and "X" to 2, so here
    ''' the empty code is the zero enum value.
    ''' </summary>
    Private Shared mHidden As String() = {"-", "", "Y", "X"}
    Private Shared mOperandFlag As String() = {"", "B", "K", "H", "C", "V", "I", "O", "T"}
    ''' <summary>
    ''' Has no empty entry, so a blank code is unknown and converts to -1, while "NIL" is value 0.
    ''' </summary>
    Private Shared mAreaType As String() = {"NIL", "ROW", "COL", "CEL", "AGG", "FIX", "REP", "VAR", "FLT", "ATR", "QVR", "EXC", "CON", "DYN", "ERR", "SHT", "SOB", "DOC", "I01", "I02", "I03", "I04", "I05", "I06", "I07", "I08", "I09", "I10", "I11", "I12", "I13", "I14", "I15", "I16"}
    Private Shared mLocalAggregationType As String() = {"", "C", "G", "R", "S", "O", "2", "3", "4", "5", "6", "7", "0"}
    Private Shared mDrillstate As String() = {"", "L", "C", "E"}
    ''' <summary>
    ''' Parallel to mTextChangedWith: ToChangedWithText indexes the text table with the same enum
    ''' value, so both tables must keep the same order and length (ten entries each).
    ''' </summary>
    Private Shared mChangedWith As String() = {"", "1", "2", "C", "F", "R", "T", "N", "3", "M"}
    ''' <summary>
    ''' Display texts only; no method converts these back into codes.
    ''' </summary>
    Private Shared mTextChangedWith As String() = {"BEx Query Designer", "Ad-Hoc Query Designer", "Planning Modeler", "SAP Content Activation", "Function RSZ_DB_ELT_COPY_INTO_OBJVERS", "ABAP Report COMPONENT_RESTORE", "SAP Transport System", "Transient element, requires processing", "BW Modeling Tools", "Query-Migration-Tool"}
    ''' <summary>
    ''' Starts with "D", so "D" is enum value 0 and the empty code is value 1.
    ''' </summary>
    Private Shared mDisplayResult As String() = {"D", "", "C", "U"}
    Private Shared mNormalizationType As String() = {"", "C", "G", "R"}
    Private Shared mSortDirection As String() = {"", "A", "D"}
    Private Shared mSortBy As String() = {"", "K", "T"}
    ''' <summary>
    ''' No empty entry: "S" through "A" are values 0..4, and null or empty input becomes -1.
    ''' </summary>
    Private Shared mErrorType As String() = {"S", "I", "W", "E", "A"}
#End Region

    ''' <summary>
    ''' Private and empty so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Convert Rowset Types"
    ''' <summary>
    ''' Any non-blank text counts as true, not only "X"; null and whitespace-only values give False.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal iAbapValue As String) As Boolean
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If
        Return (iAbapValue.Trim <> "")
    End Function

    ''' <summary>
    ''' Writes "X" for true and a single space for false; ToBoolean reads both back correctly
    ''' because it trims before testing. IIf returns Object, which is converted to the String
    ''' result.
    ''' </summary>
    Public Shared Function ToAbap(ByVal iValue As Boolean) As String
        Return IIf(iValue, "X", " ")
    End Function

    ''' <summary>
    ''' The equality test treats Nothing as empty, so null and "" both return 0; whitespace-only or
    ''' non-numeric text makes Integer.Parse throw FormatException.
    ''' </summary>
    Public Shared Function ToInteger(ByVal iAbapValue As String) As Integer
        If (iAbapValue = "") Then
            Return 0
        End If

        ' A trailing sign is allowed because the backend format puts the minus after the digits: "
        ' 12-" parses to -12, matching what ToAbap(Integer) writes.
        ToInteger = [Integer].Parse(iAbapValue, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowTrailingSign)
    End Function

    ''' <summary>
    ''' The format's second section handles negatives and prints the sign after the digits with no
    ''' leading minus: -12 gives "12-" and 0 gives "0". No thousands separators are written.
    ''' </summary>
    Public Shared Function ToAbap(ByVal iValue As Integer) As String
        Return iValue.ToString("#########0;#########0-")
    End Function

    ''' <summary>
    ''' Pads on the left with zeros to iDigits characters, so ToAbap(42, 4) gives "0042"; a longer
    ''' result is returned unchanged. For negatives the zeros go before the digits, so -5 with 3
    ''' digits gives "05-".
    ''' </summary>
    Public Shared Function ToAbap(ByVal iValue As Integer, ByVal iDigits As Integer) As String
        Return ToAbap(iValue).PadLeft(iDigits, "0"c)
    End Function

    ''' <summary>
    ''' Reads an eight-character yyyyMMdd string by adding years, months and days onto
    ''' Date.MinValue, the first day of year 1, so each part is reduced by one before it is added.
    ''' Null, blank and "00000000" all give Date.MinValue, which ToAbap(Date) writes back as an
    ''' empty string.
    ''' </summary>
    Public Shared Function ToDate(ByVal iAbapValue As String) As Date
        Dim lAbapValue As String = ""
        Dim retVal As Date = Date.MinValue
        If (iAbapValue IsNot Nothing) Then
            lAbapValue = iAbapValue.Trim
        End If
        If (lAbapValue = "" OrElse lAbapValue = "00000000") Then Return retVal
        If (lAbapValue.Length = 8) Then
            ' Parts are applied in the order year, month, day; for example, month "03" adds two
            ' months to January, giving March.
            retVal = retVal.AddYears(CInt(Val(lAbapValue.Substring(0, 4))) - 1)
            retVal = retVal.AddMonths(CInt(Val(lAbapValue.Substring(4, 2))) - 1)
            retVal = retVal.AddDays(CInt(Val(lAbapValue.Substring(6, 2))) - 1)
        Else
            ' Any other length is reported through the trace log, and the method still returns
            ' Date.MinValue.
            Log.Trace.Fail("Could not convert given date value", "")
        End If
        Return retVal
    End Function

    Public Shared Function ToAbap(ByVal iValue As Date) As String

        ' Both Date.MinValue and Date.MaxValue are written as empty, so MaxValue read back through
        ' ToDate becomes MinValue.
        If (iValue = Date.MinValue) Or (iValue = Date.MaxValue) Then Return ""
        ' Each format item reuses argument 0, joining year, month and day into eight digits with
        ' no separators.
        Return String.Format("{0:yyyy}{0:MM}{0:dd}", iValue)
    End Function

    ''' <summary>
    ''' Reads an HHmmss string: "013005" becomes 1 hour + 30 minutes + 5 seconds. Null, blank and
    ''' "000000" give TimeSpan.Zero, and any other length is logged and also returns Zero. Unlike
    ''' ToDate, the parts go through CDbl, which throws InvalidCastException on non-numeric text.
    ''' </summary>
    Public Shared Function ToTime(ByVal iAbapValue As String) As TimeSpan
        Dim lAbapValue As String = ""
        Dim retVal As TimeSpan = TimeSpan.Zero
        If (iAbapValue IsNot Nothing) Then
            lAbapValue = iAbapValue.Trim
        End If
        If (lAbapValue = "" Or lAbapValue = "000000") Then
            Return retVal
        Else
            If (lAbapValue.Length = 6) Then
                retVal = TimeSpan.FromHours(CDbl(lAbapValue.Substring(0, 2))) + _
TimeSpan.FromMinutes(CDbl(lAbapValue.Substring(2, 2))) + _
TimeSpan.FromSeconds(CDbl(lAbapValue.Substring(4, 2)))
            Else
                Log.Trace.Fail("Could not convert given time value", "")
            End If
        End If
        Return retVal
    End Function

    Public Shared Function ToAbap(ByVal iValue As TimeSpan) As String
        ' Zero, MinValue and MaxValue become empty, matching ToTime's reading of blank as Zero.
        If (iValue = TimeSpan.Zero Or iValue = TimeSpan.MinValue Or iValue = TimeSpan.MaxValue) Then Return ""
        ' Only the Hours, Minutes and Seconds components are written, so whole days and fractions
        ' of a second are dropped: 1 day 2 hours gives "020000".
        Return String.Format("{0:d2}{1:d2}{2:d2}", iValue.Hours, iValue.Minutes, iValue.Seconds)
    End Function

#End Region

#Region "Convert Query Element Types"

    Public Shared Function ToCommandAllowed(ByVal iBoolean As Boolean) As QDeCommandAllowed
        If iBoolean Then
            Return QDeCommandAllowed.Yes
        Else
            Return QDeCommandAllowed.No
        End If
    End Function

    Public Shared Function ToViewOpenMode(ByVal iBoolean As Boolean) As QDeViewOpenMode
        If iBoolean Then
            Return QDeViewOpenMode.Open
        Else
            Return QDeViewOpenMode.Close
        End If
    End Function

    ''' <summary>
    ''' Numeric code: Val reads the leading digits (empty or non-numeric text gives 0), and the
    ''' number is cast to the enum without checking that the value is defined.
    ''' </summary>
    Public Shared Function ToAccess(ByVal iAbapValue As String) As QDeAccess
        ToAccess = CType(CInt(Val(iAbapValue)), QDeAccess)
    End Function

    ''' <summary>
    ''' Looks up the code's position in mInfoObjectTypes. The comparison is exact and case-sensitive
    ''' with no trimming, so "cha" or "CHA " become -1.
    ''' </summary>
    Public Shared Function ToInfoObjectType(ByVal iAbapValue As String) As QDeInfoObjectType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        Return CType(System.Array.IndexOf(mInfoObjectTypes, iAbapValue), QDeInfoObjectType)
    End Function

    ''' <summary>
    ''' Inverse of ToInfoObjectType: the enum value is used directly as the array index.
    ''' </summary>
    Public Shared Function ToAbap(ByVal iValue As QDeInfoObjectType) As String
        Return mInfoObjectTypes(CInt(iValue))
    End Function

    ''' <summary>
    ''' Null and empty input both default to "I", so this returns the value at index 1 rather than
    ''' the empty entry.
    ''' </summary>
    Public Shared Function ToSign(ByVal iAbapValue As String) As QDeSign
        If (iAbapValue Is Nothing) Then
            iAbapValue = "I"
        End If
        If (iAbapValue = "") Then
            iAbapValue = "I"
        End If

        ToSign = CType(System.Array.IndexOf(mSign, iAbapValue), QDeSign)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSign) As String
        Return mSign(CInt(iValue))
    End Function

    ''' <summary>
    ''' Only Include and Exclude are mapped; any other sign leaves the local at Nothing, the zero
    ''' value of SELTSignType.
    ''' </summary>
    Public Shared Function ToSelTSignType(ByVal iSign As QDeSign) As SELT.SELTSignType
        Dim lSignType As SELT.SELTSignType = Nothing
        If (iSign = QDeSign.Include) Then
            lSignType = SELT.SELTSignType.SELT_SIGN_TYPE_INCLUDE
        ElseIf (iSign = QDeSign.Exclude) Then
            lSignType = SELT.SELTSignType.SELT_SIGN_TYPE_EXCLUDE
        End If
        Return lSignType
    End Function

    ''' <summary>
    ''' Defaults null and empty input to "EQ" (index 1), mirroring ToSign.
    ''' </summary>
    Public Shared Function ToOpt(ByVal iAbapValue As String) As QDeOpt
        If (iAbapValue Is Nothing) Then
            iAbapValue = "EQ"
        End If
        If (iAbapValue = "") Then
            iAbapValue = "EQ"
        End If

        ToOpt = CType(System.Array.IndexOf(mOpt, iAbapValue), QDeOpt)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeOpt) As String
        Return mOpt(CInt(iValue))
    End Function

    ''' <summary>
    ''' Nine operators have selector counterparts; any other QDeOpt value falls through the Select
    ''' Case and returns the zero value of SELTOperatorType.
    ''' </summary>
    Public Shared Function ToSelTOperatorType(ByVal iOperator As QDeOpt) As SELT.SELTOperatorType
        Dim lOperatorType As SELT.SELTOperatorType = Nothing
        Select Case iOperator
            Case QDeOpt.Equal
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_EQUAL
            Case QDeOpt.NotEqual
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_NOT_EQUAL
            Case QDeOpt.Greater
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_GREATER
            Case QDeOpt.GreaterEqual
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_GREATER_EQUAL
            Case QDeOpt.Less
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_LESS
            Case QDeOpt.LessEqual
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_LESS_EQUAL
            Case QDeOpt.Between
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_BT
            Case QDeOpt.NotBetween
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_NOT_BT
            Case QDeOpt.Pattern
                lOperatorType = SELT.SELTOperatorType.SELT_OPERATOR_CP
        End Select
        Return lOperatorType

    End Function

    Public Shared Function ToLowHighFlag(ByVal iAbapValue As String) As QDeLowHighFlag
        ' For strings, comparing with Nothing is true for both null and "", so the substitution
        ' only changes null; Val("") then yields 0.
        If (iAbapValue = Nothing) Then
            iAbapValue = ""
        End If
        ToLowHighFlag = CType(CInt(Val(iAbapValue)), QDeLowHighFlag)
    End Function

    ''' <summary>
    ''' Writes the enum's integer as plain decimal text, which ToLowHighFlag reads back through Val.
    ''' </summary>
    Public Shared Function ToAbap(ByVal iValue As QDeLowHighFlag) As String
        Return CStr(CInt(iValue))
    End Function

    Public Shared Function ToSelectionMode(ByVal iAbapValue As String) As QDeSelectionMode
        ToSelectionMode = CType(CInt(Val(iAbapValue)), QDeSelectionMode)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSelectionMode) As String
        Return CStr(CInt(iValue))
    End Function

    Public Shared Function ToSelectionType(ByVal iAbapValue As String) As QDeSelectionType
        ' Unlike its neighbours, this uses CInt on the string instead of Val, so empty or
        ' non-numeric input raises InvalidCastException instead of becoming 0.
        ToSelectionType = CType(CInt(iAbapValue), QDeSelectionType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSelectionType) As String
        Return CStr(CInt(iValue))
    End Function

    Public Shared Function ToNavigationMode(ByVal iAbapValue As String) As QDeNavigationMode
        ToNavigationMode = CType(CInt(Val(iAbapValue)), QDeNavigationMode)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeNavigationMode) As String
        Return CStr(CInt(iValue))
    End Function

    Public Shared Function ToAggregationType(ByVal iAbapValue As String) As QDeAggregationType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' Table lookup as in ToInfoObjectType; an unknown code becomes -1, which
        ' ToAbap(QDeAggregationType) cannot index.
        ToAggregationType = CType(System.Array.IndexOf(mAggregationType, iAbapValue), QDeAggregationType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeAggregationType) As String
        Return mAggregationType(CInt(iValue))
    End Function

    Public Shared Function ToKeyFigureType(ByVal iAbapValue As String) As QDeKeyFigureType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToKeyFigureType = CType(System.Array.IndexOf(mKeyFigureType, iAbapValue), QDeKeyFigureType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeKeyFigureType) As String
        Return mKeyFigureType(CInt(iValue))
    End Function

    Public Shared Function ToInternalAbapType(ByVal iAbapValue As String) As QDeInternalAbapType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToInternalAbapType = CType(System.Array.IndexOf(mInternalAbapType, iAbapValue), QDeInternalAbapType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeInternalAbapType) As String
        Return mInternalAbapType(CInt(iValue))
    End Function

    Public Shared Function ToCompoundState(ByVal iAbapValue As String) As QDeCompoundState
        ' Numeric code read through Val, as in ToAccess.
        ToCompoundState = CType(CInt(Val(iAbapValue)), QDeCompoundState)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeCompoundState) As String
        ' Val on the boxed enum yields its numeric value as a Double, and CStr writes it without
        ' decimals, so value 2 gives "2". This is the same text that CStr(CInt(...)) produces in
        ' the other numeric writers.
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToElementType(ByVal iAbapValue As String) As QDeElementType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToElementType = CType(System.Array.IndexOf(mElementType, iAbapValue), QDeElementType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeElementType) As String
        Return mElementType(CInt(iValue))
    End Function

    Public Shared Function ToScalingFactor(ByVal iAbapValue As String) As QDeScalingFactor
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' Subtracting one makes the empty code -1 and "0".."9" become 0..9; an unknown code
        ' becomes -2.
        ToScalingFactor = CType(System.Array.IndexOf(mScalingFactor, iAbapValue) - 1, QDeScalingFactor)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeScalingFactor) As String
        ' Adds the offset back before indexing, so only values -1..9 are valid here.
        Return mScalingFactor(CInt(iValue) + 1)
    End Function

    Public Shared Function ToDecimalPlaces(ByVal iAbapValue As String) As QDeDecimalPlaces
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' Same offset scheme as ToScalingFactor, applied to mDecimalPlaces.
        ToDecimalPlaces = CType(System.Array.IndexOf(mDecimalPlaces, iAbapValue) - 1, QDeDecimalPlaces)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeDecimalPlaces) As String
        Return mDecimalPlaces(CInt(iValue) + 1)
    End Function

    Public Shared Function ToFormulaCollision(ByVal iAbapValue As String) As QDeFormulaCollision
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToFormulaCollision = CType(System.Array.IndexOf(mFormulaCollision, iAbapValue), QDeFormulaCollision)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeFormulaCollision) As String
        Return mFormulaCollision(CInt(iValue))
    End Function

    Public Shared Function ToHidden(ByVal iAbapValue As String) As QDeHidden
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' Offset by one like ToScalingFactor: "-" gives -1, "" gives 0, "Y" gives 1 and "X" gives
        ' 2, and unknown codes give -2.
        ToHidden = CType(System.Array.IndexOf(mHidden, iAbapValue) - 1, QDeHidden)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeHidden) As String
        ' Valid values are -1..2; the offset is added back before indexing.
        Return mHidden(CInt(iValue) + 1)
    End Function

    Public Shared Function ToOperandFlag(ByVal iAbapValue As String) As QDeOperandFlag
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToOperandFlag = CType(System.Array.IndexOf(mOperandFlag, iAbapValue), QDeOperandFlag)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeOperandFlag) As String
        Return mOperandFlag(CInt(iValue))
    End Function

    Public Shared Function ToResultPosition(ByVal iAbapValue As String) As QDeResultPosition
        ToResultPosition = CType(CInt(Val(iAbapValue)), QDeResultPosition)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeResultPosition) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToSignPresentation(ByVal iAbapValue As String) As QDeSignPresentation
        ToSignPresentation = CType(CInt(Val(iAbapValue)), QDeSignPresentation)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSignPresentation) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToSuppressZeros(ByVal iAbapValue As String) As QDeSuppressZeros
        ToSuppressZeros = CType(CInt(Val(iAbapValue)), QDeSuppressZeros)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSuppressZeros) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToAxis(ByVal iAbapValue As String) As QDeAxis
        ToAxis = CType(CInt(Val(iAbapValue)), QDeAxis)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeAxis) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToAreaType(ByVal iAbapValue As String) As QDeAreaType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' mAreaType has no empty entry, so blank or null input returns -1 rather than the value of
        ' "NIL".
        ToAreaType = CType(System.Array.IndexOf(mAreaType, iAbapValue), QDeAreaType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeAreaType) As String
        Return mAreaType(CInt(iValue))
    End Function

    Public Shared Function ToLocalAggregationType(ByVal iAbapValue As String) As QDeLocalAggregationType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToLocalAggregationType = CType(System.Array.IndexOf(mLocalAggregationType, iAbapValue), QDeLocalAggregationType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeLocalAggregationType) As String
        Return mLocalAggregationType(CInt(iValue))
    End Function

    Public Shared Function ToCellType(ByVal iAbapValue As String) As QDeCellType
        ToCellType = CType(CInt(Val(iAbapValue)), QDeCellType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeCellType) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToDrillstate(ByVal iAbapValue As String) As QDeDrillstate
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToDrillstate = CType(System.Array.IndexOf(mDrillstate, iAbapValue), QDeDrillstate)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeDrillstate) As String
        Return mDrillstate(CInt(iValue))
    End Function

    Friend Shared Function ToChangedWith(ByVal iAbapValue As String) As QueryChangedWith
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' Unknown codes become -1, which neither ToAbap(QueryChangedWith) nor ToChangedWithText
        ' can index.
        ToChangedWith = CType(System.Array.IndexOf(mChangedWith, iAbapValue), QueryChangedWith)
    End Function

    Friend Shared Function ToAbap(ByVal iValue As QueryChangedWith) As String
        Return mChangedWith(CInt(iValue))
    End Function

    Friend Shared Function ToChangedWithText(ByVal iValue As QueryChangedWith) As String
        ' Returns the display text from the parallel table mTextChangedWith; value -1 from an
        ' unknown code raises IndexOutOfRangeException.
        Return mTextChangedWith(CInt(iValue))
    End Function

    Public Shared Function ToDisplayResult(ByVal iAbapValue As String) As QDeDisplayResult
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ' Because mDisplayResult starts with "D", an empty code becomes 1 and "D" becomes 0.
        ToDisplayResult = CType(System.Array.IndexOf(mDisplayResult, iAbapValue), QDeDisplayResult)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeDisplayResult) As String
        Return mDisplayResult(CInt(iValue))
    End Function

    Public Shared Function ToNormalizationType(ByVal iAbapValue As String) As QDeNormalizationType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToNormalizationType = CType(System.Array.IndexOf(mNormalizationType, iAbapValue), QDeNormalizationType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeNormalizationType) As String
        Return mNormalizationType(CInt(iValue))
    End Function

    Public Shared Function ToThreeState(ByVal iAbapValue As String) As QDeThreeState
        ToThreeState = CType(CInt(Val(iAbapValue)), QDeThreeState)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeThreeState) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToSortDirection(ByVal iAbapValue As String) As QDeSortDirection
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToSortDirection = CType(System.Array.IndexOf(mSortDirection, iAbapValue), QDeSortDirection)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSortDirection) As String
        Return mSortDirection(CInt(iValue))
    End Function

    Public Shared Function ToSortBy(ByVal iAbapValue As String) As QDeSortBy
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If

        ToSortBy = CType(System.Array.IndexOf(mSortBy, iAbapValue), QDeSortBy)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeSortBy) As String
        Return mSortBy(CInt(iValue))
    End Function

    Public Shared Function ToSelectionObjectType(ByVal iAbapValue As String) As QDeFilterType
        ' Reads a numeric code into QDeFilterType through Val, like ToAccess.
        ToSelectionObjectType = CType(CInt(Val(iAbapValue)), QDeFilterType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeFilterType) As String
        Return CStr(Val(CObj(iValue)))
    End Function

    Public Shared Function ToErrorType(ByVal iAbapValue As String) As QDeMessageType
        If (iAbapValue Is Nothing) Then
            iAbapValue = ""
        End If
        ' Null is turned into "", which is not in mErrorType, so both null and empty input return
        ' -1.
        ToErrorType = CType(System.Array.IndexOf(mErrorType, iAbapValue), QDeMessageType)
    End Function

    Public Shared Function ToAbap(ByVal iValue As QDeMessageType) As String
        Return mErrorType(CInt(iValue))
    End Function

    Public Shared Function ToCheckState(ByVal iBoolean As Boolean) As CheckState
        If iBoolean Then
            Return CheckState.Checked
        Else
            Return CheckState.Unchecked
        End If
    End Function

    ''' <summary>
    ''' Five variable types have selector counterparts; any other value is reported through the
    ''' debug log, and the unassigned local's zero value is returned.
    ''' </summary>
    Public Shared Function ToSELTVariableType(ByVal iVariableType As QDeVariableType) As SELT.SELTVariableType
        Dim lVariableType As SELT.SELTVariableType
        Select Case iVariableType
            Case QDeVariableType.ExitVariable
                lVariableType = SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_EXIT
            Case QDeVariableType.MultipleSelection
                lVariableType = SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_MULTIPLE
            Case QDeVariableType.HierarchyNode
                lVariableType = SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_NODE
            Case QDeVariableType.SingleSelection
                lVariableType = SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_SINGLE
            Case QDeVariableType.HierarchySelection
                lVariableType = SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_HIER
            Case Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() + "- variable type not supported", "")
        End Select

        Return lVariableType

    End Function

    ''' <summary>
    ''' Inverse of ToSELTVariableType over the same five pairs; an unmapped selector type is logged
    ''' and returns the zero value of QDeVariableType.
    ''' </summary>
    Public Shared Function ToVariableType(ByVal iVariableType As SELT.SELTVariableType) As QDeVariableType
        Dim lVariableType As QDeVariableType
        Select Case iVariableType
            Case SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_EXIT
                lVariableType = QDeVariableType.ExitVariable
            Case SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_MULTIPLE
                lVariableType = QDeVariableType.MultipleSelection
            Case SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_NODE
                lVariableType = QDeVariableType.HierarchyNode
            Case SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_SINGLE
                lVariableType = QDeVariableType.SingleSelection
            Case SELT.SELTVariableType.SELT_REP_VARIABLE_TYPE_HIER
                lVariableType = QDeVariableType.HierarchySelection
            Case Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() + "- variable type not supported", "")
        End Select

        Return lVariableType

    End Function

#End Region

End Class

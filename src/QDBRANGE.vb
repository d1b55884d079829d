' Models one filter range of a query selection: a sign, an operator, a low and optional high
' value, an optional hierarchy, and settings for offset, factor, unit and alert level. A range
' reaches its characteristic, selection line and selection only through the owning collection in
' Ranges, so most members need an attached range. FromTable fills the range from server records
' and ToTable writes it back. CalculateKey rebuilds the identity key whenever low, high or
' hierarchy change. The display, icon, context-menu, command and paste members pass the range's
' state to the designer UI and defer to the selection or area where the range cannot decide.
Option Strict On
Option Explicit On 

Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.QueryDesigner.QDgConstants

Partial Friend Class QDbRange
    Inherits QDbModelBase

    ''' <summary>
    ''' Declared WithEvents so that assigning a new low value moves the RedisplayNecessary
    ''' subscription to that object; the same holds for mHigh.
    ''' </summary>
    Private WithEvents mLow As IQDNamedObject
    Private WithEvents mHigh As IQDNamedObject
    Private mHierarchy As QDsHierarchy
    Private mSelectionObjectType As QDeFilterType

    ''' <summary>
    ''' The range collection that owns this range; Nothing while the range is detached.
    ''' </summary>
    Public Property Ranges As QDcRange
    Public Property Sign As QDeSign
    Public Property [Operator] As QDeOpt
    ''' <summary>
    ''' Offsets appear in Name and Text when they are asked for offsets, and they are part of the
    ''' key built by CalculateKey.
    ''' </summary>
    Public Property ShiftLow As Integer
    Public Property ShiftHigh As Integer
    ''' <summary>
    ''' Term and Factor are appended to the key, so two ranges that differ only in these values get
    ''' different keys.
    ''' </summary>
    Public Property Term As Integer
    Public Property Factor As Integer
    Public Property FactorType As Integer
    Public Property FacInfoObject As QDbInfoObject
    Public Property AlertLevel As Integer
    Public Property UnitKey As String
    Public Property CurrKey As String
    Public Property ValuePresentation As QDpValuePresentation


    'Event handlers for evevnts
    '******************************************************************************************
    Private Sub RedisplayNecessaryHandler(ByVal iSource As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Handles mLow.RedisplayNecessary, mHigh.RedisplayNecessary
        ' Forwards a change in the low or high value to the owning selection; a detached range has
        ' no selection and drops the notice.
        If Selection IsNot Nothing Then Selection.OnRedisplayNecessary(iEventArgs)
    End Sub

    ''' <summary>
    ''' Creates a detached range with no owner; the key is computed at once so Key is never left
    ''' unset.
    ''' </summary>
    Public Sub New()
        ValuePresentation = New QDpValuePresentation(Me)
        CalculateKey()
    End Sub

    ''' <summary>
    ''' Attaches the range by appending it to the given collection; iRanges must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal iRanges As QDcRange)
        ValuePresentation = New QDpValuePresentation(Me)
        Ranges = iRanges
        Ranges.Add(Me)
    End Sub

    ''' <summary>
    ''' Same as the appending constructor, but the range is placed at iPosition in the collection.
    ''' </summary>
    Public Sub New(ByVal iRanges As QDcRange, ByVal iPosition As Integer)
        ValuePresentation = New QDpValuePresentation(Me)
        Ranges = iRanges
        Ranges.Insert(iPosition, Me)
    End Sub

    ''' <summary>
    ''' Resets the values and hierarchy and refreshes the key; sign, operator, offsets and the other
    ''' settings are kept.
    ''' </summary>
    Public Sub Clear()
        mLow = Nothing
        mHigh = Nothing
        mHierarchy = QDsHierarchy.Empty
        CalculateKey()
    End Sub

    ' Read-only properties
    '******************************************************************************************
    Public ReadOnly Property Characteristic() As QDbCharacteristic
        Get
            ' Each of these read-only properties walks up one level (range, collection, line,
            ' selection) and yields Nothing as soon as a link is missing, instead of throwing.
            Dim wSelectionLine As QDbSelectionLine = SelectionLine
            Characteristic = Nothing
            If wSelectionLine IsNot Nothing Then Characteristic = wSelectionLine.Characteristic
        End Get
    End Property

    Public ReadOnly Property SelectionLine() As QDbSelectionLine
        Get
            Dim wRanges As QDcRange = Ranges
            SelectionLine = Nothing
            If wRanges IsNot Nothing Then SelectionLine = wRanges.SelectionLine
        End Get
    End Property

    Public ReadOnly Property Selection() As QDbSelection
        Get
            Dim wSelectionLine As QDbSelectionLine = SelectionLine
            Selection = Nothing
            If wSelectionLine IsNot Nothing Then Selection = wSelectionLine.Selection
        End Get
    End Property

    Public ReadOnly Property LowIsVariable() As Boolean
        Get
            Return TypeOf mLow Is QDbVariable
        End Get
    End Property

    Public ReadOnly Property HighIsVariable() As Boolean
        Get
            Return TypeOf mHigh Is QDbVariable
        End Get
    End Property


    ' Read/write properties
    '******************************************************************************************
    Private Function CalculateOffsetPresentation(ByVal iFromText As String, ByVal iToText As String, Optional ByVal iWithOffset As Boolean = False) As String
        ' Joins a low text and an optional high text into one label, adding the signed offsets
        ' when iWithOffset is set.
        Dim wRet As String = ""
        Dim wAddSign As Boolean = iToText <> ""
        ' CInt(True) is -1 in VB, so a product of two converted conditions is 1 only when both are
        ' True; Select Case 1 therefore picks the single case whose two conditions both hold.
        Select Case 1
            Case CType(iWithOffset = False, Integer) * CType(wAddSign = False, Integer)
                wRet = String.Format("{0}", iFromText)
            Case CInt(iWithOffset = False) * CInt(wAddSign)
                wRet = String.Format("{0} - {1}", iFromText, iToText)
            Case CInt(iWithOffset) * CInt(wAddSign = False)
                ' The format writes a positive offset with a plus sign and a negative one with a
                ' minus sign, so low "Jan" with ShiftLow 3 gives "Jan+3", and with ShiftLow -2
                ' gives "Jan-2".
                wRet = String.Format("{0}{1:+0;-0;\}", iFromText, ShiftLow)
            Case CInt(iWithOffset) * CInt(wAddSign)
                wRet = String.Format("{0}{2:+0;-0;\} - {1}{3:+0;-0;\}", iFromText, iToText, ShiftLow, ShiftHigh)
        End Select
        CalculateOffsetPresentation = wRet
    End Function

    ''' <summary>
    ''' A hierarchy range shows only the low name with the hierarchy name in brackets, and the high
    ''' value is ignored. Otherwise the label is a single value or "low - high" built by
    ''' CalculateOffsetPresentation. When no label can be built, the result is "error".
    ''' </summary>
    Public Function Name(Optional ByVal iWithOffset As Boolean = False) As String
        Dim wRet As String = ""
        If mHierarchy.IsHierarchy Then
            If mLow IsNot Nothing Then
                wRet = String.Format("{0} ({1})", mLow.Name, mHierarchy.Name)
            End If
        Else
            If mHigh Is Nothing Then
                If mLow IsNot Nothing Then wRet = CalculateOffsetPresentation(mLow.Name, "", iWithOffset)
            Else
                If (mLow IsNot Nothing) AndAlso (mHigh IsNot Nothing) Then
                    wRet = CalculateOffsetPresentation(mLow.Name, mHigh.Name, iWithOffset)
                End If
            End If
        End If
        If wRet = "" Then wRet = "error"
        Name = wRet
    End Function

    ''' <summary>
    ''' Mirrors Name but uses the resolved plain texts of the values and the hierarchy text instead
    ''' of the names.
    ''' </summary>
    Public Function Text(Optional ByVal iWithOffset As Boolean = False) As String
        Dim wRet As String = ""
        If mHierarchy.IsHierarchy Then
            If mLow IsNot Nothing Then
                wRet = String.Format("{0} ({1})", mLow.Text.ValueResolvedPlain, mHierarchy.Text(False))
            End If
        Else
            If mHigh Is Nothing Then
                If mLow IsNot Nothing Then wRet = CalculateOffsetPresentation(mLow.Text.ValueResolvedPlain, "", iWithOffset)
            Else
                If (mLow IsNot Nothing) AndAlso (mHigh IsNot Nothing) Then
                    wRet = CalculateOffsetPresentation(mLow.Text.ValueResolvedPlain, mHigh.Text.ValueResolvedPlain, iWithOffset)
                End If
            End If
        End If
        If wRet = "" Then wRet = "error"
        Text = wRet
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: a hierarchy, or a variable selection whose VariableType is
    ''' "2", gives Node before the low value is looked at. A variable low value is classified by its
    ''' ParameterSelection code, and any unlisted code falls back to Range.
    ''' </summary>
    Public ReadOnly Property SelectionType() As QDeSelectionType
        Get
            If Hierarchy.IsHierarchy Then
                Return (QDeSelectionType.Node)
            ElseIf TypeOf Selection Is QDbVariable Then
                If CType(Selection, QDbVariable).VariableType.Value = "2" Then Return (QDeSelectionType.Node)
            End If

            If LowIsVariable Then
                Select Case CType(mLow, QDbVariable).ParameterSelection.Value
                    Case "S" : Return (QDeSelectionType.SelectOption)
                    Case "Q" : Return (QDeSelectionType.PreQuery)
                    Case "T" : Return (QDeSelectionType.PrecalculatedTable)
                    Case Else : Return (QDeSelectionType.Range)
                End Select
            ElseIf TypeOf mLow Is QDbRestrictedKeyfigure Then
                Return (QDeSelectionType.RestrictedKeyfigure)
            ElseIf TypeOf mLow Is QDbCalculatedKeyfigure Then
                Return (QDeSelectionType.CalculatedKeyfigure)
            ElseIf TypeOf mLow Is QDbKeyFigure Then
                Return (QDeSelectionType.BasicKeyfigure)
            Else
                Return (QDeSelectionType.Range)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the type from the selection line through Ranges, so this throws on a detached range.
    ''' </summary>
    Public ReadOnly Property SelectionObjectType() As QDeFilterType
        Get
            Return (Ranges.SelectionLine.SelectionObjectType)
        End Get
    End Property

    Public Property Low() As IQDNamedObject
        Get
            Return (mLow)
        End Get
        Set(ByVal value As IQDNamedObject)
            ' Reference comparison, so assigning the same object again does not recompute the key.
            If mLow IsNot value Then
                mLow = value
                CalculateKey()
            End If
        End Set
    End Property

    Public Property High() As IQDNamedObject
        Get
            Return (mHigh)
        End Get
        Set(ByVal value As IQDNamedObject)
            If mHigh IsNot value Then
                mHigh = value
                CalculateKey()
            End If
        End Set
    End Property

    Public Property Hierarchy() As QDsHierarchy
        Get
            Return (mHierarchy)
        End Get
        Set(ByVal value As QDsHierarchy)
            ' Hierarchies are compared by Key, so a value with an equal key is not stored and does
            ' not trigger a key update.
            If mHierarchy.Key <> value.Key Then
                mHierarchy = value
                CalculateKey()
            End If
        End Set
    End Property


    ' Internal communication methods
    '******************************************************************************************
    Friend Sub FromTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, ByVal iElements As QDcElement)
        Dim wInfoProvider As QDbInfoProvider = Ranges.SelectionLine.SelectionLines.Selection.InfoProvider()

        mSelectionObjectType = QDgEnum.ToSelectionObjectType(isRange.SOTP)
        ' A Nil object type from the record is stored as Space.
        If mSelectionObjectType = QDeFilterType.Nil Then mSelectionObjectType = QDeFilterType.Space
        Sign = QDgEnum.ToSign(isRange.SIGN)
        [Operator] = QDgEnum.ToOpt(isRange.OPT)
        ' If range type = Selection Option and variable is used,
        ' Low will be filled with variable but BI allows Kalender Day as
        ' "constant" value of variable
        mLow = QDgGlobal.CreateValue(isRange.LOWFLAG, isRange.LOW, isRange.LOWTXTLG, Ranges.SelectionLine.Characteristic, iElements, wInfoProvider)
        ' If the low value could not be resolved and LOW holds a 25-character id, the element is
        ' loaded by that id and added to iElements. Creation is then retried once so the value can
        ' find the new element.
        If mLow Is Nothing AndAlso isRange.LOW.Length = 25 Then
            'If reference to new element, element should be created
            ' because the id comes from other query
            Dim wElement As QDbElement = QDbElement.Load(QDeElementType.Nil, "", isRange.LOW, "")
            If wElement IsNot Nothing Then
                iElements.Add(wElement, True)
                mLow = QDgGlobal.CreateValue(isRange.LOWFLAG, isRange.LOW, isRange.LOWTXTLG, Ranges.SelectionLine.Characteristic, iElements, wInfoProvider)
            End If
        End If
        ' A range without a low value is unexpected here: an attached debugger breaks and the
        ' assertion logs the case, but loading continues with mLow left as Nothing.
        If mLow Is Nothing Then
            If Debugger.IsAttached Then Debugger.Break()
        End If
        Log.Debug.Assert(mLow IsNot Nothing, QDgGlobal.DisplayClassAndMethod() & "- No low value found!", "")
        mHigh = QDgGlobal.CreateValue(isRange.HIGHFLAG, isRange.HIGH, isRange.HIGHTXTLG, Ranges.SelectionLine.Characteristic, iElements, wInfoProvider)
        ' The hierarchy name, version and date are each created with their own flag, so each of
        ' them may be a constant or another kind of value independently.
        mHierarchy.Name = QDgGlobal.CreateValue(isRange.HIENMFLAG, isRange.HIENM, isRange.HIETXTLG, iElements)
        mHierarchy.Version = QDgGlobal.CreateValue(isRange.VERSIONFLAG, isRange.VERSION, QDmMetaBase.MetaHierarchyVersion)
        mHierarchy.DateTo = QDgGlobal.CreateValue(isRange.DATETOFLAG, isRange.DATETO, QDmMetaBase.MetaDate)
        mHierarchy.TempHierJoinType = isRange.THJT
        ValuePresentation.AbapValue = isRange.CHAPRSNT
        AlertLevel = QDgEnum.ToInteger(isRange.ALERTLEVEL)
        FacInfoObject = QDgGlobal.InfoObjects.Item(isRange.FACIOBJNM)
        Factor = QDgEnum.ToInteger(isRange.FACTOR)
        FactorType = QDgEnum.ToInteger(isRange.FACTORTYPE)
        ShiftHigh = QDgEnum.ToInteger(isRange.SHIFTHIGH)
        ShiftLow = QDgEnum.ToInteger(isRange.SHIFTLOW)
        Term = QDgEnum.ToInteger(isRange.TERM)
        UnitKey = isRange.MEEHT
        CurrKey = isRange.WAERS
        CalculateKey()
    End Sub

    ''' <summary>
    ''' Loads the range from a server variable record rather than a range record. VARTYP decides how
    ''' LOW and HIGH are read, the hierarchy parts are set as constants, and the operator is then
    ''' normalised against the hierarchy.
    ''' </summary>
    Friend Sub FromTable(ByVal isVar As Communication.RZX0.RSZ_X_VAR, ByVal iElements As QDcElement) 'Variables
        Dim wCharacteristic As QDbCharacteristic = Ranges.SelectionLine.Characteristic

        Sign = QDgEnum.ToSign(isVar.SIGN)
        [Operator] = QDgEnum.ToOpt(isVar.OPT)
        ' Variable type "5" reads LOW as a constant; every other type reads it as a plain value.
        If isVar.VARTYP = "5" Then
            mLow = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, isVar.LOW, isVar.LOWTXTLG, wCharacteristic)
        Else
            mLow = QDgGlobal.CreateValue(QDeLowHighFlag.Value, isVar.LOW, isVar.LOWTXTLG, wCharacteristic)
        End If
        mHierarchy.SetConstantName(isVar.HIENM)
        mHierarchy.SetConstantVersion(isVar.VERSION)
        mHierarchy.SetConstantDateTo(isVar.DATETO)
        ' HIGH is read only when the record has a non-empty HIGH; with type "2" it is read as an
        ' info object reference.
        If isVar.HIGH <> "" Then
            If isVar.VARTYP = "2" Then
                mHigh = QDgGlobal.CreateValue(QDeLowHighFlag.InfoObject, isVar.HIGH, isVar.HIGHTXTLG, wCharacteristic)
            Else
                mHigh = QDgGlobal.CreateValue(QDeLowHighFlag.Value, isVar.HIGH, isVar.HIGHTXTLG, wCharacteristic)
            End If
            ' mHigh is only valid when variable type is Node, Interval or 
            ' Hierarchy, but not with constant value.


            If [Operator] = QDeOpt.Equal AndAlso Hierarchy.IsHierarchy = False Then
                [Operator] = QDeOpt.Between
            End If
            If [Operator] = QDeOpt.Between AndAlso Hierarchy.IsHierarchy Then
                ' with hierarchy, operator is always equal
                [Operator] = QDeOpt.Equal
            End If
        End If
        CalculateKey()
    End Sub

    ''' <summary>
    ''' Writes the range into a server range record; it reverses FromTable field by field and always
    ''' returns True. SELTP is derived from SelectionType, not stored, and SOTP comes from the
    ''' selection line, so the range must be attached.
    ''' </summary>
    Public Function ToTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ToTable = True

        isRange.SELTP = QDgEnum.ToAbap(SelectionType)
        isRange.SOTP = QDgEnum.ToAbap(SelectionObjectType)
        isRange.SIGN = QDgEnum.ToAbap(Sign)
        isRange.OPT = QDgEnum.ToAbap([Operator])

        isRange.LOW = QDgGlobal.GetValue(mLow, iToTableInfo)
        isRange.LOWFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mLow))

        isRange.HIGH = QDgGlobal.GetValue(mHigh, iToTableInfo)
        isRange.HIGHFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mHigh))

        isRange.HIENM = QDgGlobal.GetValue(Hierarchy.Name, iToTableInfo)
        isRange.HIENMFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(Hierarchy.Name))
        isRange.VERSION = QDgGlobal.GetValue(Hierarchy.Version, iToTableInfo)
        isRange.VERSIONFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(Hierarchy.Version))
        'For Date variable should be treited different because the variable cannot be saved ABAP wise
        'needs separate handling
        If Hierarchy.DateToIsVariable Then
            isRange.DATETO = QDgGlobal.GetValue(Hierarchy.DateTo, iToTableInfo)
        Else
            isRange.DATETO = QDgGlobal.GetValue(Hierarchy.DateTo)
        End If
        isRange.DATETOFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(Hierarchy.DateTo))

        ' For a drilldown with a non-Space object type, the join type is taken from the
        ' drilldown's presentation hierarchy rather than from the range's own hierarchy.
        If TypeOf Selection Is QDbDrilldown AndAlso SelectionObjectType <> QDeFilterType.Space Then
            Dim wDrilldown As QDbDrilldown = CType(Selection, QDbDrilldown)
            isRange.THJT = wDrilldown.PresentationHierarchy.TempHierJoinType
        Else
            isRange.THJT = Hierarchy.TempHierJoinType
        End If
        isRange.CHAPRSNT = ValuePresentation.AbapValue
        isRange.ALERTLEVEL = QDgEnum.ToAbap(AlertLevel, 2)
        isRange.FACIOBJNM = QDgGlobal.GetValue(FacInfoObject)
        isRange.FACTOR = QDgEnum.ToAbap(Factor, 4)
        isRange.FACTORTYPE = QDgEnum.ToAbap(FactorType)
        isRange.SHIFTLOW = QDgEnum.ToAbap(ShiftLow)
        isRange.SHIFTHIGH = QDgEnum.ToAbap(ShiftHigh)
        isRange.TERM = QDgEnum.ToAbap(Term, 4)
        isRange.MEEHT = UnitKey
        isRange.WAERS = CurrKey
    End Function

    ''' <summary>
    ''' Writes the variable form of the range and always returns True. The hierarchy version and
    ''' date are written only when the hierarchy name gives a non-empty value; otherwise those
    ''' record fields keep what they held.
    ''' </summary>
    Public Function ToTable(ByVal isVar As Communication.RZX0.RSZ_X_VAR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ToTable = True
        Dim wTemp As String

        isVar.SIGN = QDgEnum.ToAbap(Sign)
        isVar.OPT = QDgEnum.ToAbap([Operator])
        isVar.LOW = QDgGlobal.GetValue(mLow, iToTableInfo)
        isVar.HIGH = QDgGlobal.GetValue(mHigh, iToTableInfo)
        wTemp = QDgGlobal.GetValue(Hierarchy.Name)
        If wTemp <> "" Then
            isVar.HIENM = wTemp
            isVar.VERSION = QDgGlobal.GetValue(Hierarchy.Version)
            isVar.DATETO = QDgGlobal.GetValue(Hierarchy.DateTo)
        End If
    End Function

    ''' <summary>
    ''' A range reports no dependent collection.
    ''' </summary>
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return (Nothing)
        End Get
    End Property


    ' Public methods
    '******************************************************************************************
    Public Function Delete() As Boolean
        ' The selection is read before Dispose so that the redisplay notice goes to the selection
        ' that held the range. The function always returns True.
        Delete = True
        Dim wSelection As QDbSelection = Selection
        Dispose()
        wSelection.SendRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
    End Function

    ''' <summary>
    ''' The clone starts detached: it keeps the copied values but has no owning collection until one
    ''' is assigned.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim wRet As QDbRange = CType(MyBase.Clone, QDbRange)
        wRet.Ranges = Nothing
        Clone = wRet
    End Function

    ' Public virtual methods
    '******************************************************************************************
    Public Shadows ReadOnly Property Key() As String
        Get
            Return MyBase.Key
        End Get
    End Property
    ''' <summary>
    ''' Builds the key from the operator (omitted for Equal and Nil), low key with ShiftLow, high
    ''' key with ShiftHigh, hierarchy key, Term and Factor. For example, Equal, low key "A" shift 0,
    ''' no high, no hierarchy, Term 0 and Factor 1 give "A(0)01". Sign is not part of the key. Only
    ''' Clear, the Low, High and Hierarchy setters, New() and FromTable call this method.
    ''' </summary>
    Private Function CalculateKey() As String
        Dim wKeyLow As String = ""
        Dim wKeyHigh As String = ""
        Dim wKeyHierarchy As String = ""
        Dim wKeyOperator As String = ""
        If [Operator] <> QDeOpt.Equal And [Operator] <> QDeOpt.Nil Then wKeyOperator = QDgEnum.ToAbap([Operator]) & "#"
        If mLow IsNot Nothing Then wKeyLow = mLow.Key & "(" & ShiftLow & ")"
        If mHigh IsNot Nothing Then wKeyHigh = "#" & mHigh.Key & "(" & ShiftHigh & ")"
        If Hierarchy.IsHierarchy Then wKeyHierarchy = "#" & Hierarchy.Key
        MyBase.Key = wKeyOperator & wKeyLow & wKeyHigh & wKeyHierarchy & Term.ToString & Factor.ToString
        CalculateKey = MyBase.Key
    End Function

    Public ReadOnly Property IsKeyfigure() As Boolean
        Get
            Return TypeOf mLow Is QDbKeyFigure OrElse
                 TypeOf mLow Is QDbRestrictedKeyfigure OrElse
                 TypeOf mLow Is QDbCalculatedKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' Picks the icon from three things: hierarchy or not, variable or not, and sign with operator.
    ''' Any combination that is not listed returns -1; for example, a hierarchy range with a
    ''' variable and Between has no icon.
    ''' </summary>
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            Dim wIconId As Integer = -1
            Dim wHasVariable As Boolean = LowIsVariable OrElse HighIsVariable

            If Hierarchy.IsHierarchy Then 'Hirarchy
                If wHasVariable Then 'Variable
                    If Sign = QDeSign.Include Then
                        Select Case [Operator]
                            Case QDeOpt.Equal
                                wIconId = QDgConstants.IconId.VariableHierarchy
                        End Select
                    ElseIf Sign = QDeSign.Exclude Then
                        Select Case [Operator]
                            Case QDeOpt.Equal
                                wIconId = QDgConstants.IconId.VariableNotHierarchy
                        End Select
                    End If
                Else 'no variable
                    If Sign = QDeSign.Include Then
                        Select Case [Operator]
                            ' Without a variable, an included hierarchy range accepts Between as
                            ' well as Equal; the other hierarchy branches accept only Equal.
                            Case QDeOpt.Equal, QDeOpt.Between
                                wIconId = QDgConstants.IconId.ValueHierarchy
                        End Select
                    ElseIf Sign = QDeSign.Exclude Then
                        Select Case [Operator]
                            Case QDeOpt.Equal
                                wIconId = QDgConstants.IconId.ValueNotHierarchy
                        End Select
                    End If
                End If
            Else 'No hierarchy
                If wHasVariable Then 'Variable
                    If Sign = QDeSign.Include Then
                        Select Case [Operator]
                            Case QDeOpt.Equal : wIconId = QDgConstants.IconId.VariableEqual
                            Case QDeOpt.Greater : wIconId = QDgConstants.IconId.VariableGreater
                            Case QDeOpt.GreaterEqual : wIconId = QDgConstants.IconId.VariableGreaterEqual
                            Case QDeOpt.Less : wIconId = QDgConstants.IconId.VariableLess
                            Case QDeOpt.LessEqual : wIconId = QDgConstants.IconId.VariableLessEqual
                            Case QDeOpt.Between : wIconId = QDgConstants.IconId.VariableInterval
                        End Select
                    ElseIf Sign = QDeSign.Exclude Then
                        Select Case [Operator]
                            Case QDeOpt.Equal : wIconId = QDgConstants.IconId.VariableNotEqual
                            Case QDeOpt.Between : wIconId = QDgConstants.IconId.VariableNotInterval
                        End Select
                    End If
                Else 'no Variable
                    If Sign = QDeSign.Include Then
                        Select Case [Operator]
                            Case QDeOpt.Equal : wIconId = QDgConstants.IconId.ValueEqual
                            Case QDeOpt.Greater : wIconId = QDgConstants.IconId.ValueGreater
                            Case QDeOpt.GreaterEqual : wIconId = QDgConstants.IconId.ValueGreaterEqual
                            Case QDeOpt.Less : wIconId = QDgConstants.IconId.ValueLess
                            Case QDeOpt.LessEqual : wIconId = QDgConstants.IconId.ValueLessEqual
                            Case QDeOpt.Between : wIconId = QDgConstants.IconId.ValueInterval
                            Case QDeOpt.Pattern : wIconId = QDgConstants.IconId.Pattern
                        End Select
                    ElseIf Sign = QDeSign.Exclude Then
                        Select Case [Operator]
                            Case QDeOpt.Equal : wIconId = QDgConstants.IconId.ValueNotEqual
                            Case QDeOpt.Between : wIconId = QDgConstants.IconId.ValueNotInterval
                            Case QDeOpt.Pattern : wIconId = QDgConstants.IconId.PatternExcl
                        End Select
                    End If
                End If
            End If

            Return wIconId
        End Get
    End Property

    ''' <summary>
    ''' The base class fills the view first; the range then replaces the read-only flag and the
    ''' texts. A variable low value that the user may not display gets a placeholder text and
    ''' returns NoDetails. When mLow is Nothing, the base texts stay.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ToDisplayHeader = QDeToDisplayResult.Display

        Dim wAreaType As QDeAreaType = iDisplayContext.AreaType

        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)

        ' over ruled the read-only set by QDbModelBase through the selection
        cView.ReadOnly = Selection.AccessAchieved < QDeAccess.Change

        If mLow IsNot Nothing Then
            If TypeOf mLow Is QDbVariable Then
                If CType(mLow, QDbVariable).AccessAllowed >= QDeAccess.Display Then
                    cView.Text = Text(True)
                    cView.Name = Name(True)
                    ' In instance debug mode the key is appended to the text to tell ranges apart.
                    If InstanceDebug Then cView.Text &= "-" & cView.Key
                Else
                    ' NA
                    cView.Text = QDgGlobal.TextPool("ZWD", "(Display not allowed)")
                    ToDisplayHeader = QDeToDisplayResult.NoDetails
                End If
            Else
                cView.Text = Text(True)
                cView.Name = Name(True)
                If InstanceDebug Then cView.Text &= "-" & cView.Key
            End If
        End If
    End Function

    ''' <summary>
    ''' Nothing range-specific is shown in the detail; the base result is returned.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ToDisplayDetail = QDeToDisplayResult.Display

        Dim wAreaType As QDeAreaType = iDisplayContext.AreaType

        ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
    End Function

    ''' <summary>
    ''' Clipboard and, unless the low value is a key figure, range entries are added only in areas
    ''' that carry values; the base class then adjusts the menu further.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        If QDgGlobal.AreaChecks.AreaIsWithValues(iCommandContext.AreaType) Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard
            If IsKeyfigure = False Then cPopupMenu = cPopupMenu Or QDePopupMenu.Range
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ''' <summary>
    ''' Edit commands are allowed when the selection has more than Display access, or always when
    ''' the range has no selection. SelectValues is decided only in the filter and selection-detail
    ''' areas, and elsewhere cResult stays untouched. EditText and ConstantSelection are refused.
    ''' The save commands are passed to the parent area.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Dim wArea As QDbArea = Nothing

        Select Case iCommand.Name

            Case "ConstantSelection" : ToCommandAllowed(False, cResult)
            Case "Cut" : ToCommandAllowed(If(Selection IsNot Nothing, Selection.AccessAchieved > QDeAccess.Display, True), cResult)
            Case "Copy" : ToCommandAllowed(If(Selection IsNot Nothing, Selection.AccessAchieved > QDeAccess.Display, True), cResult)
            Case "Paste" : ToCommandAllowed(If(Selection IsNot Nothing, Selection.AccessAchieved > QDeAccess.Display, True), cResult)
            Case "RemoveModelObject" : ToCommandAllowed(If(Selection IsNot Nothing, Selection.AccessAchieved > QDeAccess.Display, True), cResult)
            Case "SelectValues" : If iCommandContext.AreaType = QDeAreaType.FilterState OrElse iCommandContext.AreaType = QDeAreaType.FilterSpace OrElse iCommandContext.AreaType = QDeAreaType.SelectionDetail Then ToCommandAllowed(If(Selection IsNot Nothing, Selection.AccessAchieved > QDeAccess.Display, True), cResult)

            Case "EditText" : ToCommandAllowed(False, cResult)

            Case "SaveAsElement" : ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)
            Case "SaveElement" : ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)

        End Select

        ' An AskArea answer is settled by the selection's parent area for the current area type;
        ' with no selection or no area the command becomes Nil. The base class still gets the
        ' final say.
        If cResult = QDeCommandAllowed.AskArea Then
            If Selection IsNot Nothing Then
                wArea = Selection.ParentArea(iCommandContext.AreaType)
                If wArea IsNot Nothing Then
                    wArea.CommandAllowed(iCommand, iCommandContext, cResult)
                Else
                    cResult = QDeCommandAllowed.Nil
                End If
            Else
                cResult = QDeCommandAllowed.Nil
            End If
        End If
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Only value or range sources may be pasted. The owning selection line decides whether pasting
    ''' is possible, and any answer other than Nil is widened to AboveAndBelow, since a paste lands
    ''' next to this range.
    ''' </summary>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        PasteAllowed = QDeRelativePositions.Nil
        Dim wSelectionLine As QDbSelectionLine = SelectionLine

        If cPasteInfo.SourceIsValueType = True OrElse cPasteInfo.SourceIsRange = True Then
            If wSelectionLine IsNot Nothing Then
                PasteAllowed = wSelectionLine.PasteAllowed(cPasteInfo)
                If PasteAllowed <> QDeRelativePositions.Nil Then PasteAllowed = QDeRelativePositions.AboveAndBelow
            End If
        End If
    End Function
    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim wSelection As QDbSelection = Selection
        If wSelection IsNot Nothing Then
            ' The paste position is this range's index, moved one place on unless Above is
            ' requested; for example, a range at index 2 with Below pastes at index 3.
            Dim wPosition As Integer = Ranges.IndexOf(Me)
            If (iRelativePosition And QDeRelativePositions.Above) <> QDeRelativePositions.Above Then
                wPosition += 1
            End If
            wSelection.Paste(SelectionLine.Characteristic, wPosition, iPasteInfo, eUndoBuffer)
        End If
    End Function

    ''' <summary>
    ''' Gives a one-line debug form "RNG: low - high", using a value's own debug text when it
    ''' supports one and otherwise its text and name.
    ''' </summary>
    Public Overrides ReadOnly Property _Debug() As String
        Get
            Dim wLow As String = ""
            Dim wHigh As String = ""
            If TypeOf mLow Is IQDDebugSupport Then
                wLow = DirectCast(mLow, IQDDebugSupport)._Debug
            ElseIf mLow IsNot Nothing Then
                wLow = String.Format("{0} [{1}]", mLow.Text.Value, mLow.Name)
            End If
            If TypeOf mHigh Is IQDDebugSupport Then
                wHigh = " - " & DirectCast(mHigh, IQDDebugSupport)._Debug
            ElseIf mHigh IsNot Nothing Then
                wHigh = String.Format(" - {0} [{1}]", mHigh.Text.Value, mHigh.Name)
            End If
            Return "RNG: " & wLow & wHigh
        End Get
    End Property

    ''' <summary>
    ''' Adds the low and high values to cElements when they pass the type check for iType, then lets
    ''' the hierarchy add its own elements.
    ''' </summary>
    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As Type = Nothing)
        If QDgGlobal.TypeChecks.IsType(Low, iType, True) Then cElements.Add(CType(Low, QDbElement), True)
        If QDgGlobal.TypeChecks.IsType(High, iType, True) Then cElements.Add(CType(High, QDbElement), True)
        Hierarchy.ElementsGet(cElements, iType)
    End Sub

End Class

' Models a query variable: a reusable element whose type, processing type, parameter selection and
' replacement settings live in property objects created by the field initializers. Shared lookups
' find variables by name or uid in the global element collection, loading and registering them on
' a miss, and the Parse functions use them to resolve &NAME& tokens in text. FromTable reads an
' RSZ_X_VAR row into the properties. The ToTable overloads write them back and decide by variable
' type which related tables get rows. The Check functions, most of them combined in IsError,
' validate a variable, while the undo, display and selector-interface members adapt it to the rest
' of the program.
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.selector.api

Imports System.Text.RegularExpressions
Imports System.Math



''' <summary> Represents a query variable. </summary>
Friend Class QDbVariable
    Inherits QDbDrilldown
    Implements IQDValueType
    Implements com.sap.bi.et.selector.api.ISelVariable  ' BEx Selector
    Implements IQDCallLate

#Region "Shared Members"

    ''' <summary>
    ''' Resolves a variable by technical name, with or without surrounding ampersands. The global
    ''' element collection is searched first, then the element loader is asked, and any variable
    ''' found is registered in the global collection. iType "0" accepts every variable type; any
    ''' other value must equal VariableType.ValueResolved, or Nothing is returned. Example:
    ''' "&amp;ZVAR1&amp;" is trimmed to "ZVAR1"; if ZVAR1 has type "4" and iType is "3", the caller
    ''' gets Nothing even though the variable was found.
    ''' </summary>
    Public Shared Function GetVariableFromName(ByVal iName As String, Optional ByVal iType As String = "0") As QDbVariable

        Dim lElement As QDbElement
        Dim lVariable As QDbVariable = Nothing
        Dim lVariableName As String
        Dim lElementIterator As IEnumerator

        ' Cut off leading and trailing '&'
        lVariableName = iName.Trim("&"c)

        ' Walks an array copy of the global elements and stops at the first variable whose Name
        ' equals the trimmed name.
        lElementIterator = QDgGlobal.Elements.ToArray().GetEnumerator()
        While lElementIterator.MoveNext()

            lElement = lElementIterator.Current
            If TypeOf lElement Is QDbVariable AndAlso lElement.Name.Value = lVariableName Then
                lVariable = lElement
                Exit While
            End If
        End While

        ' On a miss the loader is called with the name only; a result that is not a QDbVariable is
        ' ignored, so lVariable stays Nothing.
        If lVariable Is Nothing Then
            ' Try to load variable from ODS
            lElement = QDbElement.Load(QDeElementType.Variable, lVariableName, "", "")
            If TypeOf lElement Is QDbVariable Then
                lVariable = lElement
            End If
        End If

        If Not lVariable Is Nothing Then
            ' Registration happens before the type test, so a variable rejected for its type still
            ' stays in the global collection, and later lookups find it there without loading.
            QDgGlobal.Elements.Add(lVariable, True)
            If lVariable.VariableType.ValueResolved <> iType AndAlso iType <> "0" Then
                ' The variable is not of the required type
                lVariable = Nothing
            End If
        End If

        Return lVariable

    End Function

    ''' <summary>
    ''' Same flow as GetVariableFromName but keyed by uid: Elements.Item gives a direct hit,
    ''' otherwise the loader is asked with the uid. The result is registered before the iType filter
    ''' is applied, where "0" means any type.
    ''' </summary>
    Public Shared Function GetVariableFromUid(ByVal iUid As String, Optional ByVal iType As String = "0") As QDbVariable

        Dim lElement As QDbElement = QDgGlobal.Elements.Item(iUid)
        Dim lVariable As QDbVariable = Nothing

        If TypeOf lElement Is QDbVariable Then
            lVariable = lElement
        End If
        If lVariable Is Nothing Then
            lVariable = QDbElement.Load(QDeElementType.Variable, "", iUid, "")
        End If

        If Not lVariable Is Nothing Then
            QDgGlobal.Elements.Add(lVariable, True)
            If lVariable.VariableType.ValueResolved <> iType AndAlso iType <> "0" Then
                ' The variable is not of the required type
                lVariable = Nothing
            End If
        End If

        Return lVariable

    End Function

#End Region


#Region "Declarations"

    ''' <summary>
    ''' Matches a variable token as written in text: an ampersand, then 1 to 30 characters from
    ''' uppercase letters, digits, underscore and slash, then a closing ampersand. Example: in
    ''' "Sales &amp;ZVAR1&amp; and &amp;ZV2&amp;" the matches are "&amp;ZVAR1&amp;" at index 6 with
    ''' length 7 and "&amp;ZV2&amp;" at index 18 with length 5; "&amp;zvar&amp;" does not match.
    ''' </summary>
    Private Shared msVariableRegEx As New Regex("&[/_A-Z0-9]{1,30}&")

    ''' <summary>
    ''' Shared placeholder returned by EmptyInstance; its text is set in the shared constructor,
    ''' which runs after this initializer.
    ''' </summary>
    Public Shared Empty As New QDbVariable()

#End Region


#Region "Initialization and Termination"

    ''' <summary>
    ''' Shared field initializers run before this body, so Empty already exists when its text is
    ''' taken from the text pool.
    ''' </summary>
    Shared Sub New()
        Empty.Text.Value = QDgGlobal.TextPool("ZZV", "<New variable>")
    End Sub

    ''' <summary>
    ''' Common defaults for every constructor. It runs after MyBase.New, and instance field
    ''' initializers run right after the base constructor call, so the property objects declared
    ''' further down already exist here. Reusable goes through the overridden setter, which forwards
    ''' to the base, while its getter always returns True. LastChanged starts as the same change
    ''' data as Created.
    ''' </summary>
    Private Sub Init()
        pElementType = QDeElementType.Variable
        pElementSubType = QDeElementType.Variable
        ' Bit mask of the tables this element needs; FromTable clears the TripleLookup bit when
        ' the reference characteristic can't be resolved.
        pRequiredTables = IRZX0.QueryTableName.ElementDirectory Or IRZX0.QueryTableName.Variable Or IRZX0.QueryTableName.TripleLookup
        pIconId = QDgConstants.IconId.VariableShared
        ProcessingType.Value = "5"
        ParameterSelection.Value = "P"
        EntryType.Value = "0"
        VarInput.Value = True
        Reusable = True
        Created = QDsChangeData.Create()
        LastChanged = Created
        ReplaceInterval.Value = "1"
    End Sub

    Public Sub New()
        MyBase.new()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.new(iUid)
        Init()
    End Sub

    ''' <summary>
    ''' Places the new variable in the filter space of the given characteristic and keeps that
    ''' characteristic as OriginalCharacteristic. CheckReferenceCharacteristic compares new
    ''' variables against it.
    ''' </summary>
    Public Sub New(ByVal iCharacteristic As QDbCharacteristic)
        MyBase.New(iCharacteristic, QDeAreaType.FilterSpace)
        mOriginalCharacteristic = iCharacteristic
        Init()
    End Sub

    Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iCreatedViaSelectorCalledFromFilterArea As Boolean)
        ' Chains to the characteristic constructor, so Init has already run before the flag is
        ' set.
        Me.New(iCharacteristic)
        CreatedViaSelectorCalledFromFilterArea = iCreatedViaSelectorCalledFromFilterArea
    End Sub

#End Region


#Region "Factory Methods"

    ''' <summary>
    ''' Returns the registered element with this uid when it is a QDbVariable and creates a new
    ''' variable for an unknown uid. When the uid belongs to an element of another type, it throws
    ''' QDxElementException, which carries that uid.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbVariable

        Dim lElement As QDbElement = QDgGlobal.Elements.Item(iUid)

        If lElement Is Nothing Then
            lElement = New QDbVariable(iUid)
        ElseIf TypeOf lElement Is QDbVariable Then
            ' OK.
        Else
            Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                                              lElement.Text.Value, lElement.Uid, lElement.GetType.Name, "QDbVariable")) _
                                            With {.Uid = lElement.Uid}
        End If

        Return lElement

    End Function

    ''' <summary>
    ''' Loads the variables available on the server for a characteristic and variable type, and
    ''' returns only those that fit the request. Meta characteristics change the request: formula
    ''' and text send no characteristic name and force types "4" and "3". The variable meta sends no
    ''' name but keeps iVariableType, and the date and calendar-day metas send type "T". Example:
    ''' MetaText sends name Nothing and type "3", and only consistent variables of resolved type "3"
    ''' are kept.
    ''' </summary>
    Friend Shared Function Load(ByVal iCharacteristic As QDbCharacteristic, ByVal iVariableType As String) As QDcVariable

        Dim lResultData As Hashtable = Nothing
        Dim lCount As Integer
        Dim lException As BExRfcException
        Dim lElements As QDcElement
        Dim lElement As QDbElement
        Dim lVariable As QDbVariable
        Dim lCharacteristicName As String = iCharacteristic.Name.Value
        Dim lVariableType As String = iVariableType
        Dim lIsDate As Boolean

        Dim lResult As New QDcVariable("QDbVariable::Load")

        ' Make the function exclusive
        SyncLock QDgGlobal.ConnectionSync

            ' Everything from here to the return runs inside the lock on QDgGlobal.ConnectionSync,
            ' so other code locking the same object waits until this round trip is done. The
            ' branches map meta characteristics to request parameters before the call.
            If iCharacteristic Is QDmMetaBase.MetaFormula Then
                lCharacteristicName = Nothing
                lVariableType = "4"
            ElseIf iCharacteristic Is QDmMetaBase.MetaText Then
                lCharacteristicName = Nothing
                lVariableType = "3"
            ElseIf iCharacteristic Is QDmMetaBase.MetaVariable Then
                lCharacteristicName = Nothing
            ElseIf iCharacteristic Is QDmMetaBase.MetaDate OrElse iCharacteristic Is QDmMetaBase.MetaCalendarDay Then
                lVariableType = "T"
            End If

            ' Load variables from the Data Warehouse
            QDgDebug.WriteTime("FunctionModule ComponentGet")

            ' An RFC exception is caught and passed, together with the count 20000, to
            ' GetServerError, which alone decides whether the result data are processed. On
            ' success lException stays Nothing and the count comes from the call.
            lException = Nothing
            Try
                CommunicationFactory.RZX0.rszxComponentGet(Nothing, Nothing, Nothing, True, _
                                                           QDgEnum.ToAbap(QDeElementType.Variable), _
                                                           Nothing, lCharacteristicName, lVariableType, _
                                                           Nothing, lIsDate, lResultData, lCount, "")
            Catch ex As BExRfcException
                lException = ex
                lCount = 20000
            End Try

            ' Elements are created from lResultData only when GetServerError returns True;
            ' otherwise lResult is returned empty.
            If QDbMessageManager.GetServerError(lCount, lException, 1, "") Then

                QDgDebug.WriteTime()

                ' Create elements
                lElements = QDbElement.CreateElements(lResultData, Nothing)

                ' Inconsistent elements and non-variables are skipped. The branches are tested in
                ' order and the first match adds the variable. Formula and text requests accept by
                ' type alone, the variable meta by iVariableType, and the date request by
                ' characteristic. A normal request needs both a matching characteristic name and a
                ' matching type.
                For Each lElement In lElements

                    If Not lElement.IsInconsistent Then
                        If TypeOf lElement Is QDbVariable Then
                            lVariable = lElement
                            If lVariableType = "4" AndAlso lVariable.VariableType.ValueResolved = "4" Then
                                ' Formula variable
                                lResult.Add(lVariable, False)
                            ElseIf lVariableType = "3" AndAlso lVariable.VariableType.ValueResolved = "3" Then
                                ' Text variable
                                lResult.Add(lVariable, False)
                            ElseIf iCharacteristic Is QDmMetaBase.MetaVariable AndAlso lVariable.VariableType.ValueResolved = iVariableType Then
                                lResult.Add(lVariable, False)
                            ElseIf lVariableType = "T" AndAlso (lVariable.Characteristic Is QDmMetaBase.MetaDate OrElse lVariable.Characteristic Is QDmMetaBase.MetaCalendarDay) Then
                                lResult.Add(lVariable, False)
                            ElseIf lVariable.Characteristic.Name.Value = lCharacteristicName AndAlso lVariable.VariableType.ValueResolved = lVariableType Then
                                ' Normal variables for the requested characteristic
                                lResult.Add(lVariable, False)
                            End If
                        End If
                    End If

                Next lElement

                ' Free resources
                lElements.Dispose()

            End If

        End SyncLock

        ' The collection is filled inside the lock but returned after the lock is released.
        Return lResult

    End Function

#End Region


#Region "Serialization / Persistency"

    ' table
    Protected Overrides Sub FromTable(ByVal isVar As RSZ_X_VAR, ByVal iElements As QDcElement)

        ' Reads one RSZ_X_VAR row into this variable after the base class has read its own part.
        ' AbapValue assignments convert from the table format, while Value takes the property's
        ' own format. Order matters. VariableType and ProcessingType are set first because the
        ' replacement branch and the formula block test them. ParameterSelection is set before the
        ' standard-value test at the end.
        Dim lRange As QDbSelectionLine
        Dim lCharacteristic As QDbCharacteristic

        MyBase.FromTable(isVar, iElements)

        ' Copy the properties to this instance
        VariableType.AbapValue = isVar.VARTYP
        ProcessingType.AbapValue = isVar.VPROCTP

        ' Add a selection line for the characteristic
        lCharacteristic = QDgGlobal.InfoObjects(isVar.IOBJNM)
        ' The characteristic is looked up among loaded info objects, then created on demand. If
        ' both fail, the TripleLookup bit is removed from the required tables, and a selection
        ' line is still created with a Nothing characteristic.
        If lCharacteristic Is Nothing Then
            ' Try to load characteristic load on demand
            lCharacteristic = QDbCharacteristic.Create(isVar.IOBJNM)
            If lCharacteristic Is Nothing Then
                pRequiredTables = pRequiredTables And (Not IRZX0.QueryTableName.TripleLookup)
            End If
        End If
        If Not lCharacteristic Is Nothing Then
            mCharacteristicReference.Value = Nothing
            mCharacteristicReference.Value = lCharacteristic.Name.Value
        End If
        lRange = CreateSelectionLine(QDeFilterType.Space, lCharacteristic)

        ' Copy the properties to this instance
        VarInput.AbapValue = isVar.VARINPUT
        EntryType.AbapValue = isVar.ENTRYTP
        ' Replacement properties
        ReplaceInterval.AbapValue = isVar.FLAGLH
        ' Replacement path settings. The tests run in order, so FLAGR "7" wins over VPARSEL "Q",
        ' which wins over reference action "01" with a uid; anything else becomes "I". For "V" the
        ' source text becomes the name of the referenced variable, found or loaded through
        ' GetVariableFromUid. The source text stays unchanged if that variable can't be found.
        If ProcessingType.Value = "1" Then ' Replacement path
            If isVar.FLAGR = "7" Then
                ReplaceObject.Value = "CM" ' Current member
            ElseIf isVar.VPARSEL = "Q" Then
                ReplaceObject.AbapValue = "Q" ' Local query
                ReplaceSourceText.AbapValue = isVar.COMPID
            ElseIf isVar.REFERENCE_ACTION = "01" AndAlso isVar.REFERENCE_UID <> "" Then
                ReplaceObject.AbapValue = "V"
                Dim lVariable As QDbVariable = GetVariableFromUid(isVar.REFERENCE_UID, "0")
                If Not lVariable Is Nothing Then
                    ReplaceSourceText.AbapValue = lVariable.Name.Value
                End If
            Else
                ReplaceObject.AbapValue = "I" ' Input query
            End If
        End If
        ' if isVar.VPROCTP = "1"
        '       compid = ""     -> info provider
        '       compid <> ""    -> local query
        If IsCurrentMember Then
            ' IsCurrentMember depends on the ReplaceObject set just above, so a current-member row
            ' keeps ReplaceWith empty. ToTable writes FLAGR back as "7" for it, which keeps the
            ' round trip stable.
            ReplaceWith.AbapValue = ""
        Else
            ReplaceWith.AbapValue = isVar.FLAGR
        End If
        ReplaceSourceAttribute.AbapValue = isVar.ATTRINM
        AttribureName = isVar.ATTRINM
        QueryCompId = isVar.COMPID
        QueryGenUniId = isVar.QUERYNM
        QueryInfoCube = isVar.INFOCUBE
        ReferenceAction = isVar.REFERENCE_ACTION
        ReferenceUID = isVar.REFERENCE_UID
        ' Parameter selection and input field properties
        ParameterSelection.AbapValue = isVar.VPARSEL
        OffsetStart.AbapValue = isVar.FOFFSET
        OffsetLength.AbapValue = isVar.FLENGTH
        TextLength.AbapValue = isVar.TLENGTH
        ' Formula and text variable
        If VariableType.Value = "4" Then
            ' Currency, unit and their factors are read only for type "4", the formula type in the
            ' code's own comments; for other types these properties keep their defaults.
            DimensionSign.AbapValue = isVar.MWKZ ' Dimension sign
            CurrencyKey.Value = QDgGlobal.CreateValue(QDeLowHighFlag.Value, isVar.WAERS, QDmMetaBase.MetaCurrency)
            UnitKey.Value = QDgGlobal.CreateValue(QDeLowHighFlag.Value, isVar.MEEHT, QDmMetaBase.MetaUnit)
            CurrencyFactor = QDgEnum.ToInteger(isVar.WHFAC)
            UnitFactor = QDgEnum.ToInteger(isVar.MEFAC)
        End If
        ' Other properties
        IsContextFree.AbapValue = isVar.CONTEXT_FREE
        EvaluateAsBoolean.AbapValue = isVar.AS_BOOLEAN
        PersonalizeFrom.AbapValue = isVar.PERSON
        DynamicChange = QDgEnum.ToBoolean(isVar.DYNCHANGE)

        ' The old QD stored all information (sign, opt, low, high, version. etc.,) about the
        ' simple value of a single value, interval or hierarchy variable in the table RSZ_X_VAR - ISVAR-SIGN, -OPT, ..)
        ' In the new versions, starting with BW 3.5 Aug04, everything is stored in table RSZ_X_SELECT - ITSELECT
        ' in the same way as the static selections.
        If VersionLoaded < 100 AndAlso
                isVar.LOW <> "" AndAlso lRange.Ranges.Count = 0 Then

            ' We get here, if a variable was saved with an "old" version, like BW3 and is read with 3.5

            ' The old QD knew for any variable only one single value or one interval or a hierarchy option plus version/key date.
            ' So the transformation into the range array is quite simple by filling element 1.
            lRange.FromTable(isVar, iElements)

        End If

        ' Standard value
        If mVariableType.Value = "3" OrElse
                mVariableType.Value = "4" OrElse
                mVariableType.Value = "1" AndAlso mParameterSelection.Value = "T" Then
            ' The condition reads as type "3" or "4" or (type "1" with parameter selection "T"),
            ' because AndAlso binds tighter than OrElse; ToTable uses the same grouping with
            ' explicit parentheses. In these cases LOW holds the standard value text rather than a
            ' range value.
            mStandardValueText.AbapValue = isVar.LOW
        End If

        UseStartView.AbapValue = isVar.USE_STARTVIEW


    End Sub

    ''' <summary> Perform operations before saving the element.
    ''' </summary>
    ''' <returns>True, if successful.</returns>
    Protected Overrides Function SavePreProcess() As Boolean

        ' Only new variables under a query get the server authority check, which uses the query's
        ' InfoProvider name, this name and action "01". An RFC failure is mapped to count 20000
        ' for GetServerError. A False result stops the save; existing variables, and new ones
        ' without a parent query, pass with True.
        Dim lException As BExRfcException
        Dim lCount As Integer

        SavePreProcess = True

        If IsNew Then

            lException = Nothing
            lCount = 0
            Dim lQuery As QDbQuery = Parent(QDeElementType.Query)
            If Not lQuery Is Nothing Then

                Try
                    CommunicationFactory.RZX0.rszxComponentAuthtyCheck(lQuery.InfoProvider.Name.Value, _
                                                                       Name.Value, "", "", _
                                                                       QDgEnum.ToAbap(ElementType), _
                                                                       "01", lCount)
                Catch ex As BExRfcException
                    lException = ex
                    lCount = 20000
                End Try
                If Not QDbMessageManager.GetServerError(lCount, lException, 1, "") Then
                    SavePreProcess = False
                End If

            End If

        End If

        Return SavePreProcess

    End Function

    ''' <summary>Creates a new "RSZ_x_SELECT" structure in the transfer table. 
    ''' </summary>
    ''' <param name="isSelect">Current instance in the transfer table.</param>
    ''' <param name="iToTableInfo">Structure with a lot of information about the current transport process.</param>
    ''' <returns>True, if a new entry was created.</returns>
    Protected Overrides Function ToTable(ByVal isSelect As RSZ_X_SELECT, _
                                            ByVal iToTableInfo As QDbCopyInfo, _
                                            ByVal iSelectionLine As QDbSelectionLine) As Boolean

        ' Selection rows are written only for types "1", "2" and "5". For any other type the
        ' function ends without Return and yields the Boolean default False, so no row is created.
        If VariableType.Value = "1" OrElse _
           VariableType.Value = "2" OrElse _
           VariableType.Value = "5" Then

            Return MyBase.ToTable(isSelect, iToTableInfo, iSelectionLine)
        End If

    End Function

    ''' <summary>Creates new RZX0_X_S_RANGE structures in the transfer table.
    ''' </summary>
    ''' <param name="itRange">Transfer table with ranges.</param>
    ''' <param name="iToTableInfo">Structure with a lot of information about the current transport process.</param>
    ''' <returns>True, if a new entry was created.</returns>
    Protected Overrides Function ToTable(ByVal itRange As RSZ_X_RANGETable, _
                                            ByVal iToTableInfo As QDbCopyInfo) As Boolean

        ' Same type filter as the selection-row overload: ranges are written for types "1", "2"
        ' and "5" only, otherwise the result is False.
        If VariableType.Value = "1" OrElse _
           VariableType.Value = "2" OrElse _
           VariableType.Value = "5" Then

            Return MyBase.ToTable(itRange, iToTableInfo)

        End If

    End Function

    Protected Overrides Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean

        ' The base fills the element property row first. The six hierarchy and structure fields
        ' are blanked afterwards, so none of the base values for them reach the table. This
        ' overload always reports success.
        MyBase.ToTable(isEltProp, iToTableInfo)
        isEltProp.HS_OBJ = "" ' All variable-related data is stored in table rsz_x_var.
        isEltProp.HS_DIR = ""
        isEltProp.HS_TYP = ""
        isEltProp.S_OBJ = ""
        isEltProp.S_DIR = ""
        isEltProp.S_TYP = ""

        Return True

    End Function

    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, _
                                                ByVal isEltXRef As RSZ_X_ELTXREF, _
                                                ByVal iToTableInfo As QDbCopyInfo) As Boolean

        ' The cross-reference layout type depends on the source. A query that lists this variable
        ' in Using gets QueryVariable, any other query gets Variable, and a non-query source gets
        ' Nil. The base result is returned unchanged.
        Dim lResult As Boolean = MyBase.ToTable(iSource, isEltXRef, iToTableInfo)

        If TypeOf iSource Is QDbQuery Then
            If iSource.Using.Contains(Me) Then
                isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.QueryVariable)
            Else
                isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Variable)
            End If
        Else
            isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Nil)
        End If

        Return lResult

    End Function

    Protected Overrides Function ToTable(ByVal itSelect As RSZ_X_SELECTTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        ' The selection table is written only when QDgCapabilities.IsApolloBeta is True; otherwise
        ' the function returns False without writing.
        If QDgCapabilities.IsApolloBeta() Then
            Return MyBase.ToTable(itSelect, iToTableInfo)
        End If

    End Function

    Protected Overrides Function ToTable(ByVal isVar As RSZ_X_VAR, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        ' Writes all variable properties into one RSZ_X_VAR row, the reverse of FromTable. Some
        ' fields are written twice, with the later assignment winning: MWKZ is first set to
        ' DimensionSign, and LOW first comes from the selection line. The result is the one
        ' returned by the first selection line's ToTable, or True when there is no line.
        Dim lReturn As Boolean = True
        Dim lSelectionLines As QDcSelectionLine

        isVar.VNAM = Name.AbapValue
        isVar.TSTPNM = LastChanged.Name
        isVar.PERSON = PersonalizeFrom.AbapValue
        isVar.VARTYP = VariableType.AbapValue
        isVar.VPROCTP = ProcessingType.AbapValue
        isVar.VPARSEL = ParameterSelection.AbapValue
        ' Reference characteristic

        isVar.IOBJNM = CharacteristicReference.Value

        ' Falls back to the current characteristic's name when no reference characteristic is set;
        ' IOBJNM stays empty if both are missing.
        If isVar.IOBJNM = "" Then
            If Not Characteristic Is Nothing Then
                isVar.IOBJNM = Characteristic.Name.Value
            End If
        End If

        ' Replacement-path variables are always saved as not input-ready, whatever VarInput holds.
        If ProcessingType.Value = "1" Then ' Replacement path
            isVar.VARINPUT = QDgEnum.ToAbap(False)
        Else
            isVar.VARINPUT = VarInput.AbapValue
        End If

        isVar.ENTRYTP = EntryType.AbapValue
        ' Replacement properties
        If ProcessingType.Value = "1" AndAlso ReplaceObject.Value <> "Q" AndAlso ReplaceObject.Value <> "CM" Then ' Replacement path
            ' FLAGLH carries ReplaceInterval only for replacement paths whose object is neither
            ' "Q" nor "CM"; in every other case it is written empty.
            isVar.FLAGLH = ReplaceInterval.AbapValue
        Else
            isVar.FLAGLH = ""
        End If

        If IsCurrentMember Then
            isVar.FLAGR = "7"
        Else
            ' if process type = replacement path, isVar.FLAGR = <replace with> 
            isVar.FLAGR = ReplaceWith.Value
        End If

        ' The three length fields are converted by AbapValue with the argument 4.
        isVar.FOFFSET = OffsetStart.AbapValue(4)
        isVar.FLENGTH = OffsetLength.AbapValue(4)
        isVar.TLENGTH = TextLength.AbapValue(4)

        isVar.MWKZ = DimensionSign.AbapValue
        ' For a replacement path with ReplaceWith "4", MWKZ becomes "D" when the source attribute
        ' is an info object based on MetaDate. Every other case writes DimensionSign, so the
        ' assignment above acts only as a default.
        If ProcessingType.Value = "1" AndAlso ReplaceWith.Value = "4" Then '4 Attribute
            Dim lAttribute As QDbInfoObject = QDgGlobal.InfoObjects(ReplaceSourceAttribute.Value)
            If Not lAttribute Is Nothing AndAlso lAttribute.BaseInfoObject Is QDmMetaBase.MetaDate Then
                isVar.MWKZ = "D"  ' properties of time-dependent attributes 
            Else
                isVar.MWKZ = DimensionSign.AbapValue
            End If
        Else
            isVar.MWKZ = DimensionSign.AbapValue
        End If
        isVar.CONTEXT_FREE = IsContextFree.AbapValue
        ' Currency and unit keys go through QDgGlobal.GetValue with the copy info, and the factors
        ' are converted by QDgEnum.ToAbap with the argument 10.
        isVar.WAERS = QDgGlobal.GetValue(CurrencyKey.Value, iToTableInfo)
        isVar.MEEHT = QDgGlobal.GetValue(UnitKey.Value, iToTableInfo)
        isVar.WHFAC = QDgEnum.ToAbap(CurrencyFactor, 10)
        isVar.MEFAC = QDgEnum.ToAbap(UnitFactor, 10)
        isVar.ATTRINM = ReplaceSourceAttribute.Value

        isVar.COMPID = QueryCompId
        isVar.QUERYNM = QueryGenUniId
        isVar.INFOCUBE = QueryInfoCube
        isVar.REFERENCE_ACTION = ReferenceAction
        isVar.REFERENCE_UID = ReferenceUID


        isVar.DYNCHANGE = QDgEnum.ToAbap(DynamicChange)
        isVar.AS_BOOLEAN = EvaluateAsBoolean.AbapValue

        ' Only the first selection line is transferred

        lSelectionLines = SelectionLinesSpace

        ' Only the first space selection line is written into the row. With no line, the range
        ' fields are cleared and DATETO gets "00000000".
        If lSelectionLines.Count > 0 Then
            lReturn = lSelectionLines.Item(0).ToTable(isVar, iToTableInfo)
        Else

            isVar.SIGN = ""
            isVar.OPT = ""
            isVar.LOW = ""
            isVar.HIGH = ""
            isVar.HIENM = ""
            isVar.VERSION = ""
            isVar.DATETO = "00000000"

        End If


        ' Standard value
        If mVariableType.Value = "3" OrElse
                mVariableType.Value = "4" OrElse
                (mVariableType.Value = "1" AndAlso mParameterSelection.Value = "T") Then
            ' For type "3", type "4", or type "1" with "T", LOW is overwritten with the standard
            ' value text after the selection line has written it. Outside undo snapshots, a type
            ' "4" value that fails CheckDefaultValueText is saved empty, while an undo snapshot
            ' keeps the text as entered.
            isVar.LOW = mStandardValueText.Value
            ' For formula variables, a standard value, which cannot converted with syscnv_num_output
            ' should be dropped.
            If Not iToTableInfo.IsToUndo AndAlso mVariableType.Value = "4" AndAlso Not CheckDefaultValueText() Then
                isVar.LOW = ""
            End If
        End If

        isVar.USE_STARTVIEW = QDgEnum.ToAbap(UseStartView.Value)

        Return lReturn

    End Function

    Protected Overrides Function ToTable(ByVal isCompIc As RSZ_X_COMPIC, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        ' No icon row is ever written for a variable.
        Return False

    End Function

#End Region


#Region "Consistency and Error Checking"

    ''' <summary>
    ''' Finds the variable token that covers character position iPosition in iString. A match covers
    ''' it when Index &lt;= iPosition &lt; Index + Length, and regex matches never overlap, so at
    ''' most one qualifies. Example: in "Sales &amp;ZVAR1&amp;", position 8 lies in the match at 6
    ''' with length 7. So eStart = 6, eLength = 7, and eVariable is looked up by name with any type.
    ''' The out parameters are assigned only when a match covers the position.
    ''' </summary>
    Public Shared Function Parse(ByVal iString As String, ByVal iPosition As Integer, ByRef eVariable As QDbVariable, ByRef eStart As Integer, ByRef eLength As Integer) As Boolean

        Dim lVariableName As String
        Dim lMatches As MatchCollection

        lMatches = msVariableRegEx.Matches(iString)
        For Each lMatch As Match In lMatches
            If lMatch.Index <= iPosition AndAlso lMatch.Index + lMatch.Length > iPosition Then
                lVariableName = lMatch.Value
                eVariable = GetVariableFromName(lVariableName, "0")
                eStart = lMatch.Index
                eLength = lMatch.Length
                Exit For
            End If
        Next lMatch

        Return Not eVariable Is Nothing

    End Function

    ''' <summary>
    ''' Shared result buffer for the text overload of Parse. Each call clears and refills this one
    ''' instance, so a collection returned earlier changes on the next call.
    ''' </summary>
    Private Shared mdcParsedVariables As QDcVariable

    ''' <summary>
    ''' Returns each variable named by a token in iString that resolves with the requested type.
    ''' Tokens that don't resolve, or whose type differs when iVariableType isn't "0", are left out.
    ''' Lookups may load variables and register them globally as a side effect.
    ''' </summary>
    Public Shared Function Parse(ByVal iString As String, Optional ByVal iVariableType As String = "0") As QDcVariable

        Dim lVariableName As String
        Dim lMatches As MatchCollection
        Dim lVariable As QDbVariable

        lMatches = msVariableRegEx.Matches(iString)

        ' Lazy initialization
        If mdcParsedVariables Is Nothing Then
            ' Created on first use, with a label built from QDgGlobal.DisplayClassAndMethod.
            mdcParsedVariables = New QDcVariable(QDgGlobal.DisplayClassAndMethod() & "- parsed text variables")
        End If
        mdcParsedVariables.Clear()
        For Each lMatch As Match In lMatches
            lVariableName = lMatch.Value
            lVariable = GetVariableFromName(lVariableName, iVariableType)
            If Not lVariable Is Nothing Then
                mdcParsedVariables.Add(lVariable, True)
            End If
        Next lMatch

        Return mdcParsedVariables

    End Function

    ''' <summary>Checks, if all required values are given for the chosen parameter selection (not, single, 
    ''' interval or hierarchy) and if the hierarchy intervals "from" and "to" are consistent.
    ''' </summary>
    ''' <returns>True, if everything is consistent.</returns>
    Public Function CheckParameterSelection() As Boolean

        Dim lRange As QDbRange = Nothing
        Dim lRanges As QDcRange = Nothing
        Dim lCount As Integer

        ' Validates only the ranges of the first space selection line against ParameterSelection.
        ' For "P", a variable not of type "2" that has ranges must have exactly one, and it must
        ' be a hierarchy or have no High. For "M", every range with a High must be a hierarchy
        ' unless the type is "2". "I" and "T" allow at most one range, "Q" allows none, and "S"
        ' allows any. Example: "P" with a single value passes, while a plain interval or two
        ' values fail.
        If SelectionLinesSpace.Count > 0 Then
            lRanges = SelectionLinesSpace.Item(0).Ranges
            lCount = lRanges.Count
            Select Case ParameterSelection.ValueResolved()
                Case "P" ' Single value
                    If lCount > 0 AndAlso VariableType.Value <> "2" Then
                        lRange = lRanges(0)
                        If lCount <> 1 Then
                            Return False
                        Else
                            Return lRange.Hierarchy.IsHierarchy OrElse lRange.High Is Nothing
                        End If
                    Else
                        Return True
                    End If
                Case "M" ' Select options
                    Dim lHierarchy As QDsHierarchy
                    ' For "M" the result is preset to True and changed only by the Return False
                    ' inside the loop.
                    CheckParameterSelection = True
                    If VariableType.Value <> "2" Then
                        For Each lRange In lRanges
                            If Not lRange.High Is Nothing Then
                                lHierarchy = lRange.Hierarchy
                                If Not lHierarchy.IsHierarchy Then
                                    Return False
                                End If
                            End If
                        Next lRange
                    End If
                Case "I" ' Interval
                    Return lCount <= 1
                Case "S" ' Set/Stack
                    Return True
                Case "Q" ' No selection
                    Return lCount = 0
                Case "T" ' User enters set of single values and intervals (default value as key selection)
                    Return lCount <= 1
            End Select
        End If

    End Function


    ''' <summary>
    ''' Checks, if everything is OK for the InfoProvider/local Query/ or global table replacement.
    ''' </summary>
    Public Function CheckReplacementPath() As Boolean

        ' True unless a replacement path breaks a rule: type "1" with object "Q" needs a non-empty
        ' QueryCompId, and object "V" needs a non-empty ReferenceUID.
        CheckReplacementPath = True

        If ProcessingType.Value = "1" Then ' replacement path
            If VariableType.Value = "1" AndAlso ReplaceObject.Value = "Q" Then ' local query
                Return Me.QueryCompId <> ""
            End If
            If ReplaceObject.Value = "V" Then
                ' Replacement by variable
                Return Me.ReferenceUID <> ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Checks, if the variable used for a replacement by variable exists and can be used as source.
    ''' </summary>
    ''' <param name="cSourceName">Returns the name of the source variable.</param>
    Public Function CheckReplacementByVariable(ByRef cSourceName As String) As Boolean

        Dim lElement As QDbElement = Nothing
        Dim lSourceVariable As QDbVariable = Nothing

        ' Applies to replacement by variable, that is, processing type "1" with object "V". The
        ' source must already be in the global collection under ReferenceUID; unlike FromTable,
        ' this check never loads it. The source must have type "1" or "4", be input-ready, and use
        ' parameter selection "P" or "I". cSourceName is set as soon as the source is found, even
        ' when a later rule fails.
        CheckReplacementByVariable = True

        If ProcessingType.Value = "1" AndAlso ReplaceObject.Value = "V" Then
            lElement = QDgGlobal.Elements.Item(ReferenceUID)
            If lElement Is Nothing OrElse Not TypeOf lElement Is QDbVariable Then
                CheckReplacementByVariable = False
            Else
                lSourceVariable = lElement
                cSourceName = lSourceVariable.Name.Value
                If lSourceVariable.VariableType.Value <> "1" AndAlso lSourceVariable.VariableType.Value <> "4" Then
                    CheckReplacementByVariable = False
                ElseIf Not lSourceVariable.VarInput.Value Then
                    CheckReplacementByVariable = False
                ElseIf lSourceVariable.ParameterSelection.Value <> "P" AndAlso lSourceVariable.ParameterSelection.Value <> "I" Then
                    CheckReplacementByVariable = False
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Checks, if the characteristic/ attribute reference is OK depending on the variable type.
    ''' </summary>
    Public Function CheckReferenceCharacteristic() As Boolean

        ' Resolves the reference characteristic by name. When there is none and the variable was
        ' created from a formula or text meta characteristic, that original is used instead; with
        ' no characteristic at all the result is False.
        Dim lCharacteristic As QDbCharacteristic = Nothing

        CheckReferenceCharacteristic = True

        Dim lMetaCharacteristic As QDmCharacteristic = QDmMetaBase.MetaCharacteristic

        lCharacteristic = QDgGlobal.InfoObjects(CharacteristicReference.Value)

        If lCharacteristic Is Nothing Then ' Formula or text variable for the "unassigned folder"
            If TypeOf mOriginalCharacteristic Is QDmFormula OrElse TypeOf mOriginalCharacteristic Is QDmText Then
                lCharacteristic = mOriginalCharacteristic
            End If
        End If

        If lCharacteristic Is Nothing Then
            Return False
        Else

            ' For new variables of types "1", "5" and "2", the reference must be the original
            ' characteristic or its base, compared by name, so OriginalCharacteristic must be set
            ' for them. Saved variables of those types must just avoid the formula and text metas.
            ' Types "4" and "3" need their own meta for processing types "5", "3" and "4", and a
            ' different characteristic for "1". Processing type "6", and any case not listed,
            ' keeps the preset True.
            Select Case Me.VariableType.Value
                Case "1" ' variable
                    If IsNew Then
                        Return lCharacteristic.Name.Value = OriginalCharacteristic.Name.Value OrElse _
                               lCharacteristic.Name.Value = OriginalCharacteristic.BaseCharacteristic.Name.Value
                    Else
                        Return Not TypeOf lCharacteristic Is QDmFormula AndAlso _
                               Not TypeOf lCharacteristic Is QDmText
                    End If
                Case "4" ' formula
                    Select Case Me.ProcessingType.Value
                        Case "5" ' characteristic value
                            Return TypeOf lCharacteristic Is QDmFormula
                        Case "1" ' replacement path
                            Return Not TypeOf lCharacteristic Is QDmFormula
                        Case "3" ' hierarchy
                            Return TypeOf lCharacteristic Is QDmFormula
                        Case "4" ' dialog
                            Return TypeOf lCharacteristic Is QDmFormula
                        Case "6" ' exit
                    End Select
                Case "3" ' text
                    Select Case Me.ProcessingType.Value
                        Case "5" ' characteristic value
                            Return TypeOf lCharacteristic Is QDmText
                        Case "1" ' replacement path
                            Return Not TypeOf lCharacteristic Is QDmText
                        Case "3" ' hierarchy
                            Return TypeOf lCharacteristic Is QDmText
                        Case "4" ' dialog
                            Return TypeOf lCharacteristic Is QDmText
                        Case "6" ' exit
                    End Select
                Case "5"
                    If IsNew Then
                        Return lCharacteristic.Name.Value = OriginalCharacteristic.Name.Value OrElse _
                                           lCharacteristic.Name.Value = OriginalCharacteristic.BaseCharacteristic.Name.Value
                    Else
                        Return Not TypeOf lCharacteristic Is QDmFormula AndAlso _
                               Not TypeOf lCharacteristic Is QDmText
                    End If
                Case "2" ' hierarchy
                    If IsNew Then
                        Return lCharacteristic.Name.Value = OriginalCharacteristic.Name.Value OrElse _
                                           lCharacteristic.Name.Value = OriginalCharacteristic.BaseCharacteristic.Name.Value
                    Else
                        Return Not TypeOf lCharacteristic Is QDmFormula AndAlso _
                                           Not TypeOf lCharacteristic Is QDmText
                    End If

            End Select

        End If

    End Function

    ''' <summary>
    ''' Checks, if the attribute name has the allowed value.
    ''' </summary>
    Public Function CheckAttributeValue() As Boolean

        Dim lReplaceSource As QDbCharacteristic = Nothing
        Dim lReplaceSourceVariable As QDbVariable = Nothing
        Dim lReplaceAttribute As QDmReplaceAttribute = QDmMetaBase.MetaReplaceAttribute

        ' Applies only to replacement paths that replace with "4" or "6". The source
        ' characteristic comes from the reference characteristic for objects "I" and "Q", or from
        ' the characteristic of the variable named in ReplaceSourceText for "V". When that source
        ' is deserialized, the attribute must appear among the values of the shared
        ' MetaReplaceAttribute; every other case passes.
        CheckAttributeValue = True

        If ProcessingType.Value = "1" Then ' replacement path
            If ReplaceObject.Value = "I" OrElse ReplaceObject.Value = "Q" Then ' InfoProvider or local query
                lReplaceSource = QDgGlobal.InfoObjects(CharacteristicReference.Value)
            ElseIf ReplaceObject.Value = "V" AndAlso ReplaceSourceText.Value <> "" Then
                lReplaceSourceVariable = GetVariableFromName(ReplaceSourceText.Value, "0")
                If Not lReplaceSourceVariable Is Nothing Then
                    lReplaceSource = lReplaceSourceVariable.Characteristic
                End If
            End If

            If Not lReplaceSource Is Nothing Then

                If ReplaceWith.Value = "4" OrElse ReplaceWith.Value = "6" Then 'Attribute Or Attribute from info object 
                    ' Check attribute values
                    If lReplaceSource.IsDeSerialized Then
                        ' Sets the Characteristic of the shared meta object, so later readers of
                        ' that object see lReplaceSource. It then calls GetValues(False) before
                        ' Values is read.
                        lReplaceAttribute.Characteristic = lReplaceSource
                        lReplaceAttribute.GetValues(False)
                        Return lReplaceAttribute.Values.Contains(ReplaceSourceAttribute.Value)
                    End If
                End If
            End If

        End If


    End Function

    ''' <summary>
    ''' Checks if the input field length is a number greater than zero and at most 60
    ''' </summary>
    Public Function CheckInputFieldLength() As Boolean

        ' Only text variables ("3") are checked. TextLength must hold an integer, and when
        ' VarInput is set it must also lie between 1 and 60. Example: 0 fails for an input-ready
        ' variable but passes when VarInput is False, and 61 fails when input-ready.
        CheckInputFieldLength = True

        If VariableType.Value = "3" Then
            CheckInputFieldLength = QDpInteger.IsInteger(TextLength.AbapValue)
            If CheckInputFieldLength AndAlso VarInput.Value Then
                CheckInputFieldLength = TextLength.Value > 0 AndAlso TextLength.Value <= 60
            End If
        End If

    End Function

    ''' <summary>
    ''' Checks all consistency rules together.
    ''' </summary>
    Public ReadOnly Property IsError() As Boolean
        Get

            ' The checks run in a fixed order and stop at the first failure, so later checks are
            ' skipped once one fails. CheckAttributeValue, CheckReplacementByVariable and
            ' CheckCharacteristicRestrictions are not part of this chain.
            Dim lFlag As Boolean = False

            lFlag = Not CheckParameterSelection()
            If Not lFlag Then lFlag = Not CheckReplacementPath()
            If Not lFlag Then lFlag = Not CheckReferenceCharacteristic()
            If Not lFlag Then lFlag = Not CheckInputFieldLength()
            If Not lFlag Then lFlag = Not CheckOffsetStart()
            If Not lFlag Then lFlag = Not CheckOffsetLength()
            If Not lFlag Then lFlag = Not CheckDefaultValueText()

            Return lFlag

        End Get
    End Property

    Public Function CheckOffsetStart() As Boolean

        CheckOffsetStart = True

        If VariableType.Value = "3" Then ' text variables
            ' For text variables an offset left at its default passes even if it is not an
            ' integer; any entered value must pass QDpInteger.IsInteger.
            CheckOffsetStart = OffsetStart.IsDefault OrElse QDpInteger.IsInteger(OffsetStart.AbapValue)
        End If

    End Function

    Public Function CheckOffsetLength() As Boolean

        CheckOffsetLength = True

        If VariableType.Value = "3" Then ' text variables
            ' Same rule as CheckOffsetStart, applied to the offset length.
            CheckOffsetLength = OffsetLength.IsDefault OrElse QDpInteger.IsInteger(OffsetLength.AbapValue)
        End If

    End Function

    ''' <summary>
    ''' Checks if the standard value text for the variable is OK.
    ''' </summary>
    Public Function CheckDefaultValueText() As Boolean

        Dim lValue As Double

        ' For type "3", a non-empty standard text must fit into TextLength, tested only when
        ' CheckInputFieldLength passes. For type "4", non-blank text must parse as a Double.
        ' Example: TextLength 10 with an 11-character text fails. Other types always pass.
        CheckDefaultValueText = True

        If VariableType.Value = "3" Then
            'text variables: ght_cannot_convert_text
            'defaulting text is too long  for text variables

            If CheckInputFieldLength() AndAlso StandardValueText.Value IsNot Nothing AndAlso _
                StandardValueText.Value <> "" Then
                CheckDefaultValueText = TextLength.Value >= StandardValueText.Value.Length

            End If

            'formula variables:        ght_cannot_convert
            'defaulting is wrong for formula variables
        ElseIf VariableType.Value = "4" AndAlso _
            StandardValueText.Value.Trim <> "" Then

            ' Parses with the backend culture and allows a decimal point, a leading sign,
            ' surrounding blanks and group separators, but no exponent or currency symbol. Under a
            ' culture with "," as group and "." as decimal separator, " -1,234.5 " passes and
            ' "1E3" fails.
            Return Double.TryParse(StandardValueText.Value, _
                   Globalization.NumberStyles.AllowDecimalPoint Or _
                   Globalization.NumberStyles.AllowLeadingSign Or _
                   Globalization.NumberStyles.AllowLeadingWhite Or _
                   Globalization.NumberStyles.AllowTrailingWhite Or _
                   Globalization.NumberStyles.AllowThousands, QDgGlobal.CultureInfoBackend, lValue)

        End If

    End Function

    ''' <summary>
    ''' Only for variables of type drilldown 
    ''' </summary>
    Public Function CheckCharacteristicRestrictions(ByRef iDrilldown As QDbDrilldown) As Boolean

        Dim lElement As QDbElement = Nothing
        Dim lDrilldown As QDbDrilldown = Nothing
        Dim lCharacteristics As New ArrayList()
        Dim lLine As QDbSelectionLine = Nothing

        ' For types "1" and "2", every drilldown in WhereUsed is scanned, filter lines before
        ' free-characteristic lines, with one list shared across all drilldowns. The first
        ' characteristic on which this variable is a range's Low becomes the reference, and any
        ' use on a different characteristic fails. Example: used on characteristic A in one query
        ' and on B in another, the second use returns False and iDrilldown receives that
        ' drilldown.
        CheckCharacteristicRestrictions = True

        If VariableType.Value = "1" OrElse VariableType.Value = "2" Then
            For Each lElement In WhereUsed
                If TypeOf lElement Is QDbDrilldown Then
                    lDrilldown = lElement
                    ' filters
                    For Each lLine In lDrilldown.SelectionLinesSpace
                        ' Using the name with arguments calls the private overload; assigning to
                        ' the bare name sets this function's result.
                        CheckCharacteristicRestrictions = CheckCharacteristicRestrictions(lLine, lCharacteristics)
                        If Not CheckCharacteristicRestrictions Then Exit For
                    Next lLine
                    If Not CheckCharacteristicRestrictions Then Exit For

                    ' free characteristics
                    For Each lLine In lDrilldown.SelectionLinesState
                        CheckCharacteristicRestrictions = CheckCharacteristicRestrictions(lLine, lCharacteristics)
                        If Not CheckCharacteristicRestrictions Then Exit For
                    Next lLine
                    If Not CheckCharacteristicRestrictions Then Exit For
                End If
            Next lElement
        End If

        If Not CheckCharacteristicRestrictions Then
            ' Both loops exit right after a failing line, so lDrilldown is the drilldown whose
            ' line failed.
            iDrilldown = lDrilldown
        End If

    End Function


    ''' <summary>
    ''' Only ranges whose Low is this very variable count. The list never holds more than one
    ''' characteristic: the first one seen is added, and later ranges pass only if their
    ''' characteristic equals it.
    ''' </summary>
    Private Function CheckCharacteristicRestrictions(ByVal iSelectionLine As QDbSelectionLine, ByVal iCharacteristics As ArrayList) As Boolean
        Dim lRange As QDbRange = Nothing
        CheckCharacteristicRestrictions = True
        For Each lRange In iSelectionLine.Ranges
            If lRange.Low Is Me Then
                If iCharacteristics.Count = 0 Then
                    iCharacteristics.Add(lRange.Characteristic)
                ElseIf Not iCharacteristics.Contains(lRange.Characteristic) Then
                    Return False
                End If
            End If
        Next lRange
    End Function


    ''' <summary>
    ''' Checks if the variable exists in a personalization variable of a reused characteristic or datatarget.
    ''' </summary>
    Public Function CheckPersonalizationVariableExists() As Boolean

        ' Returns the flag as last set through ExistPersonalizationVariable; it defaults to True.
        CheckPersonalizationVariableExists = ExistPersonalizationVariable

    End Function

#End Region

    ''' <summary>
    ''' Kept outside the property objects, so the undo and redo overrides below save and restore it
    ''' explicitly under the key "ExistPersonalizationVariable".
    ''' </summary>
    Private mExistPersonalizationVariable As Boolean = True
    Public Property ExistPersonalizationVariable() As Boolean
        Get
            Return mExistPersonalizationVariable
        End Get

        Set(ByVal Value As Boolean)
            mExistPersonalizationVariable = Value
        End Set
    End Property


#Region "Undo/Redo"

    ''' <summary>
    ''' After the base snapshot, stores the current flag in the buffer and replaces any value
    ''' already held under that key.
    ''' </summary>
    Public Overrides Sub ToUndo(ByRef cUndoBuffer As QDbUndoRedoBuffer, Optional ByVal iCommandContext As QDbCommandContext = Nothing)
        MyBase.ToUndo(cUndoBuffer, iCommandContext)
        If Not cUndoBuffer.SerializedContent.ContainsKey("ExistPersonalizationVariable") Then
            cUndoBuffer.SerializedContent.Add("ExistPersonalizationVariable", mExistPersonalizationVariable)
        Else
            cUndoBuffer.SerializedContent("ExistPersonalizationVariable") = mExistPersonalizationVariable
        End If
    End Sub

    ''' <summary>
    ''' Restores the base state, then saves the current flag into the redo buffer before overwriting
    ''' it from the undo buffer; swapping these steps would put the restored value into the redo
    ''' buffer. CBool needs the key that ToUndo wrote to be present.
    ''' </summary>
    Public Overrides Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer, ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim lUndo As Boolean = MyBase.Undo(cUndoBuffer, cRedoBuffer)

        If Not cRedoBuffer.SerializedContent.ContainsKey("ExistPersonalizationVariable") Then
            cRedoBuffer.SerializedContent.Add("ExistPersonalizationVariable", mExistPersonalizationVariable)
        Else
            cRedoBuffer.SerializedContent("ExistPersonalizationVariable") = mExistPersonalizationVariable
        End If

        mExistPersonalizationVariable = CBool(cUndoBuffer.SerializedContent("ExistPersonalizationVariable"))

        Return lUndo

    End Function

#End Region


#Region "Other Functionality"

    ''' <summary>
    ''' Adds to the base list the elements that must be saved with this variable. For a replacement
    ''' by variable, that is the variable registered under ReferenceUID. If PersonalizeFrom is set,
    ''' it also adds the first registered variable with that name.
    ''' </summary>
    Protected Overrides Function ElementsToSave() As QDcElement

        Dim lElements As QDcElement
        Dim lElement As QDbElement = Nothing

        lElements = MyBase.ElementsToSave()

        If ProcessingType.Value = "1" AndAlso ReplaceObject.Value = "V" Then
            lElement = QDgGlobal.Elements.Item(ReferenceUID)
            If TypeOf lElement Is QDbVariable Then
                lElements.Add(lElement, True)
            End If
        End If

        ' Personalized variables
        If PersonalizeFrom.Value <> "" Then
            For Each lElement In QDgGlobal.Elements
                If TypeOf lElement Is QDbVariable AndAlso lElement.Name.Value = PersonalizeFrom.Value Then
                    lElements.Add(lElement, True)
                    Exit For
                End If
            Next lElement

        End If

        Return lElements

    End Function

    Protected Overrides ReadOnly Property ReusableAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Read Properties"


    ''' <summary>
    ''' Every call returns the same shared Empty instance.
    ''' </summary>
    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

    Public Overrides ReadOnly Property LowHighFlag() As QDeLowHighFlag
        Get
            Return QDeLowHighFlag.Variable
        End Get
    End Property

    ''' <summary>
    ''' Needs type "1", processing type "1" and object "CM" together; FromTable and ToTable map this
    ''' state to FLAGR "7".
    ''' </summary>
    ReadOnly Property IsCurrentMember() As Boolean
        Get
            Return Me.VariableType.Value = "1" AndAlso _
                   Me.ProcessingType.Value = "1" AndAlso _
                   Me.ReplaceObject.Value = "CM"
        End Get
    End Property

    ''' <summary>
    ''' True when the characteristic or its base has info object type Time, or when the base is a
    ''' QDmDate. When the characteristic or its base is Nothing, the getter ends without Return and
    ''' yields False.
    ''' </summary>
    ReadOnly Property CurrentMemberAllow() As Boolean
        Get
            If Not Characteristic Is Nothing AndAlso Not Characteristic.BaseCharacteristic Is Nothing Then
                If Characteristic.InfoObjectType = QDeInfoObjectType.Time OrElse _
                   Characteristic.BaseCharacteristic.InfoObjectType = QDeInfoObjectType.Time OrElse _
                   TypeOf Characteristic.BaseCharacteristic Is QDmDate Then
                    Return True
                Else
                    Return False
                End If

            End If
        End Get
    End Property


#End Region


#Region "Properties"


    ''' <summary>
    ''' Set only by the constructor overload that takes the flag; False for every other constructor.
    ''' </summary>
    Private mCreatedViaSelectorCalledFromFilterArea As Boolean = False

    Friend Property CreatedViaSelectorCalledFromFilterArea() As Boolean
        Get
            Return mCreatedViaSelectorCalledFromFilterArea
        End Get
        Set(ByVal Value As Boolean)
            mCreatedViaSelectorCalledFromFilterArea = Value
        End Set
    End Property

#End Region


#Region "From Properties"

    ''' <summary>
    ''' single value/list/fields: more than 8 chars
    ''' </summary>
    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get

            ' Computes the lowest version able to store this variable. Each feature raises the
            ' value through Math.Max, so the result is the highest requirement and a later test
            ' never lowers it. Example: a 10-character name gives 100, and adding replacement by
            ' variable with ReplaceWith "4" gives 102. A type-"1" current member with the
            ' capability on gives 126. A plain variable whose name has at most 8 characters stays
            ' at 11.
            Dim lVersion As Integer = 11
            If Me.Name.Value.Length > 8 Then
                lVersion = Math.Max(lVersion, 100)
            End If

            If IsContextFree.Value Then
                lVersion = Math.Max(lVersion, 100)
            End If

            If SelectionLinesSpace.Count > 0 Then
                If SelectionLinesSpace.Item(0).Ranges.Count > 1 Then
                    lVersion = Math.Max(lVersion, 100)
                End If
            End If

            ' Replacement by variable
            If ReplaceObject.Value = "V" Then
                lVersion = Math.Max(lVersion, 100)
            End If

            If UseStartView.Value Then
                lVersion = Math.Max(lVersion, 100)
            End If

            ' Replacement by first set of values of the target variable
            If ReplaceObject.Value = "V" AndAlso ReplaceWith.Value = "4" Then
                lVersion = Math.Max(lVersion, 102)
            End If

            ' Current Member
            If QDgCapabilities.IsCurrentMember() AndAlso VariableType.Value = "1" _
               AndAlso ReplaceObject.Value = "CM" Then
                ' Counts only while QDgCapabilities.IsCurrentMember is True; the processing type
                ' is not part of this test.
                lVersion = Math.Max(lVersion, 126)
            End If

            Return lVersion

        End Get
    End Property


    ''' <summary>
    ''' The getter ignores the stored value and always reports True; the setter still passes the
    ''' value on to the base property.
    ''' </summary>
    Public Overrides Property Reusable() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            MyBase.Reusable = value
        End Set
    End Property
    ''' <summary>
    ''' These read-only properties return the property objects created in the field initializers;
    ''' callers change a setting through the object's Value or AbapValue, not by replacing the
    ''' object.
    ''' </summary>
    ReadOnly Property VariableType() As QDpVariableType
        Get
            Return mVariableType
        End Get
    End Property

    ReadOnly Property ProcessingType() As QDpProcessingType
        Get
            Return mProcessingType
        End Get
    End Property

    ReadOnly Property ParameterSelection() As QDpParameterSelection
        Get
            Return mParameterSelection
        End Get
    End Property

    ReadOnly Property VarInput() As QDpBoolean
        Get
            Return mVarInput
        End Get
    End Property

    ReadOnly Property EntryType() As QDpEntryType
        Get
            Return mEntryType
        End Get
    End Property

    ReadOnly Property ReplaceInterval() As QDpReplaceInterval
        Get
            Return mReplaceInterval
        End Get
    End Property

    ReadOnly Property OffsetStart() As QDpInteger
        Get
            Return mOffsetStart
        End Get
    End Property

    ReadOnly Property OffsetLength() As QDpInteger
        Get
            Return mOffsetLength
        End Get
    End Property

    ReadOnly Property TextLength() As QDpInteger
        Get
            Return mTextLength
        End Get
    End Property

    ReadOnly Property DimensionSign() As QDpDimensionSign
        Get
            Return mDimensionSign
        End Get
    End Property

    ReadOnly Property CurrencyKey() As QDpNamedObject
        Get
            Return mCurrencyKey
        End Get
    End Property

    ReadOnly Property UnitKey() As QDpNamedObject
        Get
            Return mUnitKey
        End Get
    End Property

    ReadOnly Property EvaluateAsBoolean() As QDpBoolean
        Get
            Return mEvaluateAsBoolean
        End Get
    End Property


    ReadOnly Property PersonalizeFrom() As QDpString
        Get
            Return mPersonalizeFrom
        End Get
    End Property

    ReadOnly Property IsContextFree() As QDpBoolean
        Get
            Return mIsContextFree
        End Get
    End Property

    ''' <summary>
    ''' Always False, whatever IsContextFree currently holds.
    ''' </summary>
    ReadOnly Property IsContextFreeDefault() As Boolean
        Get
            Return False
        End Get
    End Property

    ReadOnly Property CharacteristicReference() As QDpCharacteristicReference
        Get
            Return mCharacteristicReference
        End Get
    End Property

    ReadOnly Property ReplaceObject() As QDpReplaceObject
        Get
            Return mReplaceObject
        End Get
    End Property

    ReadOnly Property ReplaceSourceText() As QDpText
        Get
            Return mReplaceSourceText
        End Get
    End Property

    ReadOnly Property ReplaceWith() As QDpReplaceWith
        Get
            Return mReplaceWith
        End Get
    End Property

    ReadOnly Property ReplaceSourceAttribute() As QDpReplaceAttribute
        Get
            Return mReplaceSourceAttribute
        End Get
    End Property

    ReadOnly Property StandardValueText() As QDpText
        Get
            Return mStandardValueText
        End Get
    End Property

    ReadOnly Property UseStartView() As QDpBoolean
        Get
            Return mUseStartView
        End Get
    End Property

    ''' <summary>
    ''' Nothing unless the variable was constructed from a characteristic.
    ''' </summary>
    ReadOnly Property OriginalCharacteristic() As QDbCharacteristic
        Get
            Return mOriginalCharacteristic
        End Get
    End Property


    ''' <summary>
    ''' Instance initializers run in declaration order, so an object passed as a constructor
    ''' argument must be declared before the object that receives it. mProcessingType comes before
    ''' mParameterSelection and mDimensionSign. mReplaceWith, mCharacteristicReference,
    ''' mReplaceSourceText, mReplaceSourceAttribute, mParameterSelection and mVarInput come before
    ''' mReplaceObject. Moving a declaration above its dependency would pass Nothing.
    ''' </summary>
    Private mVariableType As New QDpVariableType(Me)
    Private mProcessingType As New QDpProcessingType(Me)

    Private mParameterSelection As New QDpParameterSelection(Me, mProcessingType)
    Private mVarInput As New QDpBoolean(Me, "VarInput")

    Private mEntryType As New QDpEntryType(Me)

    Private mOffsetStart As New QDpInteger(Me, "OffsetStart")     ' OFFSET
    Private mOffsetLength As New QDpInteger(Me, "OffsetLength")    ' LENGTH
    Private mTextLength As New QDpInteger(Me, "TextLength")      ' TECH
    Private mDimensionSign As New QDpDimensionSign(Me, mProcessingType)

    Private mCurrencyKey As New QDpNamedObject(Me, "CurrencyKey")
    Private mUnitKey As New QDpNamedObject(Me, "UnitKey")
    Private mEvaluateAsBoolean As New QDpBoolean(Me, "EvaluateAsBoolean")

    Private mPersonalizeFrom As New QDpString(Me, "PersonalizeFrom")
    Private mIsContextFree As New QDpBoolean(Me, "IsContextFree")
    Private mCharacteristicReference As New QDpCharacteristicReference(Me)
    Private mReplaceSourceText As New QDpText(Me, "ReplaceSourceText")

    Private mReplaceWith As New QDpReplaceWith(Me)
    Private mReplaceSourceAttribute As New QDpReplaceAttribute(Me, "ReplaceSourceAttribute", mReplaceWith, mCharacteristicReference)
    Private mReplaceObject As New QDpReplaceObject(Me, mProcessingType, mReplaceSourceText, mReplaceWith, mReplaceSourceAttribute, mParameterSelection, mVarInput)
    Private mReplaceInterval As New QDpReplaceInterval(Me)
    Private mStandardValueText As New QDpText(Me, "StandardValueText")

    Private mUseStartView As New QDpBoolean(Me, "UseStartView")

    Private mOriginalCharacteristic As QDbCharacteristic = Nothing
    ''' <summary>
    ''' Holds ATTRINM as read by FromTable; ToTable writes ATTRINM from ReplaceSourceAttribute, not
    ''' from this field.
    ''' </summary>
    Public AttribureName As String = ""

    ''' <summary>
    ''' These fields are copied one to one from and to COMPID, INFOCUBE, QUERYNM, REFERENCE_ACTION
    ''' and REFERENCE_UID. QueryCompId must be non-empty for a type-"1" replacement from object "Q",
    ''' and ReferenceUID for a replacement by variable.
    ''' </summary>
    Public QueryCompId As String = ""
    Public QueryInfoCube As String = "" ' for attribute lists added from another query

    Public QueryGenUniId As String = ""
    Public ReferenceAction As String = ""
    Public ReferenceUID As String = ""

    ' Formula variables: factors of the currency and unit keys (WHFAC, MEFAC)
    Public CurrencyFactor As Integer
    Public UnitFactor As Integer
    ' The variable's value may change during navigation (DYNCHANGE)
    Public DynamicChange As Boolean

#End Region

#Region "Just For View"
    ''' <summary>
    ''' Returns the resolved text, whereas LongText for the selector interface returns Text.Value.
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Return Me.Text.ValueResolved
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the base field pName directly.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As QDpName
        Get
            Return MyBase.pName
        End Get
    End Property

#Region "IQDValueType Interface"
    Private ReadOnly Property IQDValueType_Characteristic() As QDbCharacteristic Implements IQDValueType.Characteristic
        Get
            Return MyBase.Characteristic
        End Get
    End Property

    ''' <summary> Returns the characteristic to show in the view node hierarchy.
    ''' </summary>
    Public Function DisplayCharacteristic(ByVal iView As IQDView) As QDbCharacteristic Implements IQDValueType.DisplayCharacteristic

        Dim lViewNode As QDbViewNode
        Dim lCharacteristicViewNode As QDbViewNode
        Dim lCharacteristic As QDbCharacteristic = Nothing

        ' Treats the view as a view node and climbs two parents up, returning the grandparent's
        ' ModelObject as the characteristic; a missing level yields Nothing. Example: a node two
        ' levels below a characteristic node returns that characteristic.
        lViewNode = iView
        If Not lViewNode Is Nothing Then
            lCharacteristicViewNode = lViewNode.Parent
            If Not lCharacteristicViewNode Is Nothing Then
                lCharacteristicViewNode = lCharacteristicViewNode.Parent
                If Not lCharacteristicViewNode Is Nothing Then
                    lCharacteristic = lCharacteristicViewNode.ModelObject
                End If
            End If
        End If

        Return lCharacteristic

    End Function

#End Region


#Region "Display"

    ''' <summary>
    ''' When the context has a parent characteristic, the base pool id is prefixed with that
    ''' characteristic's pool id and an underscore, so the same variable gets separate ids under
    ''' different characteristics. Example: parent id "C" and base id "V" give "C_V".
    ''' </summary>
    Default Public Overrides ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String
        Get
            ViewPoolId = MyBase.ViewPoolId(iDisplayContext)
            If Not iDisplayContext.ParentCharacteristic Is Nothing Then
                ViewPoolId = iDisplayContext.ParentCharacteristic.ViewPoolId(iDisplayContext) & "_" & ViewPoolId
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            Return QDgConstants.IconId.VariableShared
        End Get
    End Property


    ''' <summary>
    ''' In the Variable area the getter always reports expanded. Every other area, and every set,
    ''' uses the state stored for area Nil, so all those areas share one expansion state.
    ''' </summary>
    Public Overrides Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean
        Get
            If iAreaType = QDeAreaType.Variable Then
                Return True
            Else
                Expanded = MyBase.Expanded(QDeAreaType.Nil)
            End If
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Expanded(QDeAreaType.Nil) = Value
        End Set
    End Property

    ''' <summary>
    ''' Supplies variable-specific texts for three description types from the text pool, whose
    ''' second argument is the fallback text; other types come from the base.
    ''' </summary>
    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("161", "Variable")
                Case QDeDescriptionType.SaveCommandText
                    Return QDgGlobal.TextPool("ZVS", "Save variable")
                Case QDeDescriptionType.SaveAsCommandText
                    Return QDgGlobal.TextPool("ZVD", "Save variable as...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Adds the variable and save entries, plus insert-token in the formula operand area, before
    ''' the base adds its own. Flags are combined with Or, so this method removes nothing set
    ''' earlier.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)

        cPopupMenu = cPopupMenu Or QDePopupMenu.Variable Or QDePopupMenu.SaveElement

        With iCommandContext
            Select Case .AreaType

                Case QDeAreaType.FormulaOperands
                    cPopupMenu = cPopupMenu Or QDePopupMenu.InsertToken

            End Select
        End With

        MyBase.ContextMenu(iCommandContext, cPopupMenu)

    End Sub

    ''' <summary>
    ''' Marks NewVariable and EditElement as allowed; the base call comes afterwards and may still
    ''' change cResult.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                        ByVal iCommandContext As QDbCommandContext, _
                                        ByRef cResult As QDeCommandAllowed)

        With iCommand
            Select Case .Name
                Case "NewVariable"
                    ToCommandAllowed(True, cResult)
                Case "EditElement"
                    ToCommandAllowed(True, cResult)
            End Select
        End With

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    End Sub

#Region "For query design view - name of the variable is displayed in a blue bar"

    ' Header, if query is empty, because details will not be shown
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        Dim lAreaType As QDeAreaType = iDisplayContext.AreaType
        Dim lDisplayItem As Boolean = False

        ' Select Case True takes the first condition that holds. The InfoProvider area shows only
        ' type "1" and the formula operand area only type "4", while the other listed areas show
        ' every variable. In unlisted areas nothing is displayed, and the function returns its
        ' default value.
        Select Case True
            Case (QDgGlobal.AreaChecks.AreaIsInfoProvider(iDisplayContext) AndAlso VariableType.ValueResolved = "1")
                lDisplayItem = True
            Case (lAreaType = QDeAreaType.FormulaOperands AndAlso VariableType.ValueResolved = "4")
                lDisplayItem = True
            Case (lAreaType = QDeAreaType.PropertySelector)
                lDisplayItem = True
            Case (lAreaType = QDeAreaType.QueryVariable)
                lDisplayItem = True
            Case (lAreaType = QDeAreaType.DebugView)
                lDisplayItem = True
            Case (lAreaType = QDeAreaType.Variable)
                lDisplayItem = True
            Case (lAreaType = QDeAreaType.WhereUsedInfo)
                lDisplayItem = True
        End Select

        If lDisplayItem Then
            ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
            If lAreaType = QDeAreaType.Variable Then
                cView.Expanded = True
                iDisplayContext.RedisplayDetails.UsingChanged = True
            End If
        End If

    End Function

    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        Dim lRange As QDcRange
        Dim lCallBase As Boolean

        ' Defaults to Display. The Variable area shows the ranges of the selection line for
        ' Characteristic and adds a read-only "No values selected" node when there are none.
        ' DebugView delegates to the base, and other areas return Display without adding nodes.
        ToDisplayDetail = QDeToDisplayResult.Display

        With iDisplayContext

            Select Case .AreaType

                Case QDeAreaType.Variable ' Detail

                    lCallBase = False

                    lRange = SelectionLinesSpace.Item(Characteristic).Ranges

                    ToDisplayDetail = lRange.ToDisplay(cView, iDisplayContext)

                    If lRange.Count = 0 Then
                        cView.Add(QDgGlobal.TextPool("ZWA", "No values selected"), QDgConstants.IconId.MessageInformation, False, False, False, iDisplayContext, Me, True, "NoValues", -1).ReadOnly = True
                    End If

                Case QDeAreaType.DebugView

                    lCallBase = True

            End Select

            If lCallBase Then
                ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
            End If

        End With

    End Function
#End Region

#End Region

#Region "BEx Selector interfaces"
    Private ReadOnly Property LongText As String Implements ISelVariable.LongText
        Get
            Return Me.Text.Value
        End Get
    End Property
    ''' <summary>
    ''' Maps parameter selection codes to the selector enumeration: "P" to value, "M" to multiple,
    ''' "I" to interval, and every other code, such as "S", "Q" or "T", to text.
    ''' </summary>
    Private ReadOnly Property ISelVariable_ParameterSelection As SELTParameterSelection Implements ISelVariable.ParameterSelection
        Get
            Dim lResult As SELTParameterSelection
            Select Case Me.ParameterSelection.ValueResolved()
                Case "P" ' Value
                    lResult = SELTParameterSelection.SELT_PARAMSEL_VALUE
                Case "M" ' Multiple Selection (SELOPTION)
                    lResult = SELTParameterSelection.SELT_PARAMSEL_MULTIPLE
                Case "I" ' Interval
                    lResult = SELTParameterSelection.SELT_PARAMSEL_INTERVAL
                Case Else
                    lResult = SELTParameterSelection.SELT_PARAMSEL_TEXT
            End Select
            Return lResult
        End Get
    End Property
    Private ReadOnly Property TechName As String Implements ISelVariable.TechName
        Get
            Return Me.Name.Value
        End Get
    End Property
    Private ReadOnly Property ISelVariable_Uid As String Implements ISelVariable.Uid
        Get
            Return Me.Uid
        End Get
    End Property
    Private ReadOnly Property ISelVariable_VariableType As SELTVariableType Implements ISelVariable.VariableType
        Get
            ' Val reads the leading number of the resolved type code, so "4" becomes 4 and a
            ' non-numeric code becomes 0 before QDgEnum.ToSELTVariableType converts it.
            Return QDgEnum.ToSELTVariableType(CInt(Val(Me.VariableType.ValueResolved())))
        End Get
    End Property


    ''' <see cref="com.sap.bi.et.selector.api.ISelVariable.IsContextFree"/>
    Private ReadOnly Property ISelVariable_IsContextFree() As Boolean Implements ISelVariable.IsContextFree
        Get
            Return Me.IsContextFree.ValueResolved
        End Get
    End Property

    ''' <see cref="com.sap.bi.et.selector.api.ISelVariable.IsDate"/>
    Private ReadOnly Property IsDate() As Boolean Implements ISelVariable.IsDate
        Get
            ' Dereferences Characteristic.BaseCharacteristic for type "1", so such a variable
            ' needs a characteristic when this is read; IsVersion below follows the same pattern
            ' with MetaHierarchyVersion.
            Return Me.VariableType.Value = "1" AndAlso Me.Characteristic.BaseCharacteristic Is QDmMetaBase.MetaDate
        End Get
    End Property

    ''' <see cref="com.sap.bi.et.selector.api.ISelVariable.IsVersion"/>
    Private ReadOnly Property IsVersion() As Boolean Implements ISelVariable.IsVersion
        Get
            Return Me.VariableType.Value = "1" AndAlso Me.Characteristic.BaseCharacteristic Is QDmMetaBase.MetaHierarchyVersion
        End Get
    End Property

#End Region ' BEx Selector interfaces

#Region "IQDCallLate Members"

    ''' <summary>
    ''' Allows late calls for every aggregation type.
    ''' </summary>
    Private Function CallLateAllowed(ByVal iAggregation As QDeAggregationType) As Boolean Implements IQDCallLate.CallLateAllowed
        Return True
    End Function

#End Region

End Class

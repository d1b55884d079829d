' Models a formula element of a query and keeps each formula in two forms: structured formula
' lines, keyed by step number from "001", and an editable token list built from them on demand.
' IsCorrect decides which form is authoritative when reading and writing calc rows. Tokens turn
' back into lines through the parser (ToParseTokens, Parse, ToFormulaLine). Loading needs
' FromTableInit for every calc row before any FromTable call. A formula whose element properties
' mark it as an inversion root is completed in EndInit and placed by FromTableMaPosit. Formulas
' that can be inverted also keep a group of inverse formulas, built or removed as the input mode
' changes, and a catalog of operators shared by every formula.
Option Strict Off
Option Explicit On

Imports SysDiag = System.Diagnostics

''' <summary>
''' Abstract base for formula elements. Create picks the concrete subclass, and the subclasses
''' supply the inverse-formula group members through IQDFormulaInverse.
''' </summary>
Friend MustInherit Class QDbFormula
    Inherits QDbElement
    Implements IQDPropertyProvider
    Implements IQDPropertiesKeyfigure

    ''' <summary>
    ''' Operator catalog shared by every formula instance. It stays Nothing until LoadOperators has
    ''' run once.
    ''' </summary>
    Private Shared sOperator As QDcFormulaOperator

    ''' <summary>
    ''' Loads the catalog lazily on first access. The fallback path in LoadOperators always assigns
    ''' a collection, so later calls return the cached one without going back to the server.
    ''' </summary>
    Public Shared ReadOnly Property Operators() As QDcFormulaOperator
        Get
            If sOperator Is Nothing Then
                LoadOperators()
            End If
            Return sOperator
        End Get
    End Property

    ''' <summary>
    ''' Builds the catalog once. It first tries the server operator table (only when the
    ''' IsApolloBeta capability is set), then falls back to the built-in compatibility table if that
    ''' produced nothing. Rows are read in order, and the current operator group is carried forward
    ''' from row to row.
    ''' </summary>
    Private Shared Function LoadOperators() As Boolean
        If sOperator Is Nothing Then
            Dim lTextCharacteristic As QDbValue = Nothing

            If QDgCapabilities.IsApolloBeta() Then
                Dim eResult As Integer
                Dim lxOperators As com.sap.bi.et.Communication.RZX0.RSZ_X_OPERATORTable = Nothing
                Dim lBExRfcException As com.sap.bi.et.Communication.BExRfcException = Nothing

                Try
                    ' An RFC failure is caught and turned into a fixed result code. The caught
                    ' exception is passed on to GetServerError, so the failure is reported there
                    ' instead of escaping.
                    com.sap.bi.et.Communication.CommunicationFactory.RZX0.rszxQueryDesignerInit(lxOperators, eResult)
                Catch lBExRfcException
                    eResult = 20000
                End Try

                ' The server catalog is used only when GetServerError accepts the result and at
                ' least one row came back. Otherwise sOperator stays Nothing and the fallback
                ' below runs.
                If QDbMessageManager.GetServerError(eResult, lBExRfcException, 1, "") AndAlso lxOperators.Count > 0 Then
                    Dim eFormulaOperator As QDbFormulaOperator
                    sOperator = New QDcFormulaOperator(QDgGlobal.DisplayClassAndMethod)

                    For Each lxOperator As com.sap.bi.et.Communication.RZX0.RSZ_X_OPERATOR In lxOperators

                        ' A row with an empty operator is a group header. For rows [header G1,
                        ' "+", "*", header G2, "ABS"], "+" and "*" get group G1 and "ABS" gets G2.
                        ' Headers must therefore come before their operators.
                        If lxOperator.OPERATOR = "" Then
                            lTextCharacteristic = New QDbValue(QDmMetaBase.MetaOperatorGroup, lxOperator.OPGROUP, lxOperator.TXTLG)
                        ElseIf (lxOperator.OPERATOR = "-" OrElse lxOperator.OPERATOR = "+") AndAlso CInt(Val(lxOperator.ARGCOUNT)) = 1 Then
                            Continue For
                        Else
                            ' Text columns are turned into numbers with Val, and single-letter
                            ' flags are turned into booleans by comparison. A non-numeric ARGCOUNT
                            ' or PRIORITY therefore becomes 0.
                            eFormulaOperator = New QDbFormulaOperator(lxOperator.OPERATOR, lxOperator.TXTLG, CInt(Val(lxOperator.ARGCOUNT)), lxOperator.FUNCTION_FLAG = "F", CInt(Val(lxOperator.PRIORITY)), lxOperator.ASSOCIATIV = "X", lxOperator.HIDDEN = "X", lTextCharacteristic)
                            sOperator.Add(eFormulaOperator)
                            ' Operators whose name starts with "_", or that take more than two
                            ' arguments, are forced to Hidden even when the row's own flag is
                            ' blank. ToDisplayHeader then leaves them out of the operator list.
                            If lxOperator.OPERATOR.Substring(0, 1) = "_" OrElse CInt(Val(lxOperator.ARGCOUNT)) > 2 Then
                                eFormulaOperator.Hidden = True
                            End If
                        End If
                    Next
                End If
            End If

            If sOperator Is Nothing Then
                ' The fallback tree-content rows hold the operator attributes in TEXT_FROM,
                ' TECHNAME_FROM, TEXT_TO and TECHNAME_TO. These fill the same constructor
                ' positions as ARGCOUNT, FUNCTION_FLAG, PRIORITY and ASSOCIATIV in the server
                ' branch. Here a row with an empty TECHNAME is a group header.
                Dim lxOperators As com.sap.bi.et.Communication.RZX0.RSZ_X_TREECONTENTTable = com.sap.bi.et.Communication.BExCompatibility.OperatorTable
                sOperator = New QDcFormulaOperator(QDgGlobal.DisplayClassAndMethod)
                Dim eFormulaOperator As QDbFormulaOperator
                For Each lxOperator As com.sap.bi.et.Communication.RZX0.RSZ_X_TREECONTENT In lxOperators
                    If lxOperator.TECHNAME = "" Then
                        lTextCharacteristic = New QDbValue(QDmMetaBase.MetaOperatorGroup, lxOperator.RBKEY, lxOperator.TEXT)
                    Else
                        ' Unlike the server branch, the fallback skips a technical name that is
                        ' already in the collection, so the first occurrence wins.
                        If Not sOperator.Contains(lxOperator.TECHNAME) Then
                            eFormulaOperator = New QDbFormulaOperator(lxOperator.TECHNAME, lxOperator.TEXT, CInt(Val(lxOperator.TEXT_FROM)), lxOperator.TECHNAME_FROM = "F", CInt(Val(lxOperator.TEXT_TO)), lxOperator.TECHNAME_TO = "X", lxOperator.HIDDEN = "X", lTextCharacteristic)
                            sOperator.Add(eFormulaOperator)
                        End If
                    End If
                Next
            End If
        End If

        ' Returns True whenever either path produced a collection, even an empty one.
        Return sOperator IsNot Nothing
    End Function

    ''' <summary>
    ''' A formula stays editable until an "OperatorNotSupported" entry is recorded in its error bag.
    ''' CommandAllowed uses this for "EditElement".
    ''' </summary>
    Public Overrides ReadOnly Property IsEditable() As Boolean
        Get
            Return Not ErrorBag.ContainsKey("OperatorNotSupported")
        End Get
    End Property

    Public ReadOnly Property InverseFormulaCalculationHint() As QDpText
        Get
            Return mInverseFormulaCalculationHint
        End Get
    End Property


    ''' <summary>
    ''' A formula is initial when it has no formula lines, is not a parent-position indicator, and
    ''' its token list holds at most the leading empty token. Reading Tokens here can build the
    ''' token list.
    ''' </summary>
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            Dim lIsInitial As Boolean = True

            If mFormulaLines.Count > 0 OrElse IsParentPositionIndicator Then
                lIsInitial = False
            ElseIf Not Tokens Is Nothing Then
                ' After a build, Tokens always starts with the non-deletable empty token from
                ' InsertFirstToken. A count of 1 therefore means nothing was entered.
                lIsInitial = Tokens.Count <= 1
            End If

            Return lIsInitial
        End Get
    End Property
    ''' <summary>
    ''' Formula lines keyed by step number. FromTableInit creates them while loading, and
    ''' ToFormulaLine rebuilds them from a single root line "001".
    ''' </summary>
    Private mFormulaLines As New QDcFormulaLine(Me, "QDbFormula::ToDisplayDetail")

    Public Property FormulaLines() As QDcFormulaLine
        Get
            Return mFormulaLines
        End Get
        Set(ByVal Value As QDcFormulaLine)
            mFormulaLines = Value
        End Set
    End Property

    ''' <summary>
    ''' Written to CALLATE only for rows produced from tokens in ToTable. Rows produced from formula
    ''' lines take AggregationCallLate instead, gated by CallLateAllowed.
    ''' </summary>
    Private mCalculateAfterAggregation As Boolean = True
    Public Property CalculateAfterAggregation() As Boolean
        Get
            Return mCalculateAfterAggregation
        End Get
        Set(ByVal Value As Boolean)
            mCalculateAfterAggregation = Value
        End Set
    End Property

    ''' <summary>
    ''' Header aggregation read from the step-1 calc row and written into every calc row. Complexity
    ''' also returns it to its caller.
    ''' </summary>
    Private mAggregation As QDsAggregation
    Public Property Aggregation() As QDsAggregation
        Get
            Return mAggregation
        End Get
        Set(ByVal Value As QDsAggregation)
            mAggregation = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts Complexity with an empty aggregation, so the first non-empty aggregation reported by
    ''' a later line is taken as the reference.
    ''' </summary>
    Public Function Complexity() As QDeFormulaComplexity
        Dim lAggregation As QDsAggregation

        lAggregation = QDsAggregation.Empty

        Return Complexity(lAggregation)
    End Function

    ''' <summary>
    ''' Combines the complexity of each formula line. On return eAggregation is overwritten with the
    ''' formula's own Aggregation property, not with the aggregation gathered while scanning.
    ''' </summary>
    Public Function Complexity(ByRef eAggregation As QDsAggregation) As QDeFormulaComplexity
        Dim lAggregation As New QDsAggregation()

        Dim lCount As Integer
        Dim lFormulaLines As QDcFormulaLine = FormulaLines
        Dim lComplexity As QDeFormulaComplexity

        ' With no lines the result is Nil. With exactly one line, the result is that line's
        ' complexity as returned.
        If lFormulaLines.Count = 0 Then
            lComplexity = QDeFormulaComplexity.Nil
        Else
            lComplexity = lFormulaLines(0).Complexity(lAggregation)
            ' Further lines are checked only when the first line's complexity value is below 3.
            ' Otherwise the first line's value is returned as it is.
            If lComplexity < 3 Then
                For lCount = 1 To lFormulaLines.Count - 1
                    Dim lComplexity2 As QDeFormulaComplexity
                    lComplexity2 = lFormulaLines(lCount).Complexity(lAggregation)
                    ' Whichever of the two aggregations is still Nil takes the other's value, so a
                    ' line without its own aggregation counts as matching the reference.
                    If lAggregation.General = QDeAggregationType.Nil Then
                        lAggregation = eAggregation
                    ElseIf eAggregation.General = QDeAggregationType.Nil Then
                        eAggregation = lAggregation
                    End If

                    ' One complex line, or a reference aggregation of None, makes the whole
                    ' formula Complex, and the scan stops there.
                    If lComplexity2 = QDeFormulaComplexity.Complex Or eAggregation.General = QDeAggregationType.None Then
                        lComplexity = QDeFormulaComplexity.Complex
                        Exit For
                    Else
                        ' Each later line resets the result, so BasicOperands survives only if no
                        ' line leaves an aggregation different from the reference. For example,
                        ' lines with Sum, Nil and Sum give BasicOperands, while Sum then Max gives
                        ' Complex.
                        If lAggregation.Equals(eAggregation) Then
                            lComplexity = QDeFormulaComplexity.BasicOperands
                        Else
                            lComplexity = QDeFormulaComplexity.Complex
                        End If
                    End If
                Next
            End If
        End If

        Complexity = lComplexity
        eAggregation = Aggregation
    End Function

    ''' <summary>
    ''' Currency factor, read from WHFAC of the step-1 row and written to WHFAC of every calc row.
    ''' </summary>
    Private mCurrencyFactor As Integer
    Public Property CurrencyFactor() As Integer
        Get
            Return mCurrencyFactor
        End Get
        Set(ByVal Value As Integer)
            mCurrencyFactor = Value
        End Set
    End Property

    ''' <summary>
    ''' Unit factor, read from MEFAC of the step-1 row and written to MEFAC of every calc row.
    ''' </summary>
    Private mUnitFactor As Integer
    Public Property UnitFactor() As Integer
        Get
            Return mUnitFactor
        End Get
        Set(ByVal Value As Integer)
            mUnitFactor = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from SIMPL of the step-1 row and written back to SIMPL of every row. It is not derived
    ''' from the formula here.
    ''' </summary>
    Private mSimple As Boolean
    Public Property Simple() As Boolean
        Get
            Return mSimple
        End Get
        Set(ByVal Value As Boolean)
            mSimple = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from EXOT of the step-1 row and written back to EXOT of every row unchanged.
    ''' </summary>
    Private mIsExotic As Boolean
    Public Property IsExotic() As Boolean
        Get
            Return mIsExotic
        End Get
        Set(ByVal Value As Boolean)
            mIsExotic = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached token list. Nothing means it must be rebuilt. ClearTokens resets it, and FromTable
    ''' fills it directly for formulas that are not correct.
    ''' </summary>
    Private mTokens As QDcFormulaToken = Nothing
    ''' <summary>
    ''' Builds the token list on first access and keeps it until ClearTokens runs.
    ''' </summary>
    Public ReadOnly Property Tokens() As QDcFormulaToken
        Get
            If mTokens Is Nothing Then
                mTokens = New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
                mTokens.CollectionParent = Me

                ' The tokens come from line "001". A leading empty token is then inserted, and
                ' finally the empty separators are normalised. The empty-token pass needs the
                ' leading token in place first, because it never removes the token at index 0.
                ToTokenList(mTokens)
                InsertFirstToken()
                ProcessEmptyTokens()
            End If
            Return mTokens
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh, uncached list on every read. It has the leading empty token but is not
    ''' passed through ProcessEmptyTokens and has no collection parent, so it does not match Tokens
    ''' token for token.
    ''' </summary>
    Public ReadOnly Property TokensForInternalChecker() As QDcFormulaToken
        Get
            Dim eFormulaToken As QDbFormulaTokenEmpty
            Dim lTokens As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)

            ToTokenList(lTokens)

            'Insert First Token
            eFormulaToken = New QDbFormulaTokenEmpty
            eFormulaToken.Tokens = lTokens
            eFormulaToken.Deletable = False
            lTokens.Insert(0, eFormulaToken)

            TokensForInternalChecker = lTokens
        End Get
    End Property

    Private mCurrentToken As QDbFormulaToken
    ''' <summary>
    ''' The current token is only meaningful while it is still in Tokens. The getter returns Nothing
    ''' once the stored token has been removed, and the setter refuses tokens from other lists.
    ''' </summary>
    Public Property CurrentToken() As QDbFormulaToken
        Get
            If Not mCurrentToken Is Nothing AndAlso Tokens.Contains(mCurrentToken) Then
                CurrentToken = mCurrentToken
            Else
                CurrentToken = Nothing
            End If
        End Get
        Set(ByVal Value As QDbFormulaToken)
            If Not Value Is Nothing AndAlso Tokens.Contains(Value) Then
                mCurrentToken = Value
                ' Selecting a token asks the token to redisplay, so the editor can show the new
                ' selection.
                mCurrentToken.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
            Else
                mCurrentToken = Nothing
            End If
        End Set
    End Property

    Private mSelectedTokens As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
    Public ReadOnly Property SelectedTokens() As QDcFormulaToken
        Get
            Return mSelectedTokens
        End Get
    End Property

    Private mEditPosition As QDeEditPosition = QDeEditPosition.after
    Public Property EditPosition() As QDeEditPosition
        Get
            Return mEditPosition
        End Get
        Set(ByVal Value As QDeEditPosition)
            mEditPosition = Value
        End Set
    End Property

    ''' <summary>
    ''' True means the formula lines are authoritative for saving and for reference collection.
    ''' False means the raw token list is used. FromTableInit sets it from the step-1 row's OPERA
    ''' column, and TokensToFormulaLines sets it from the parse result.
    ''' </summary>
    Private mIsCorrect As Boolean = True
    Public Property IsCorrect() As Boolean
        Get
            Return mIsCorrect
        End Get
        Set(ByVal Value As Boolean)
            mIsCorrect = Value
        End Set
    End Property

    ''' <summary>
    ''' The formula is corrupt as soon as any token is a QDbFormulaTokenError. Reading this builds
    ''' Tokens if needed.
    ''' </summary>
    Public ReadOnly Property IsCorrupt() As Boolean
        Get
            Dim lCorrupted As Boolean = False
            Dim eToken As QDbFormulaToken
            For Each eToken In Tokens
                If TypeOf eToken Is QDbFormulaTokenError Then
                    lCorrupted = True
                    Exit For
                End If
            Next
            Return lCorrupted
        End Get
    End Property

    Private mIsInverse As Boolean = False
    Public Overridable ReadOnly Property IsInverse() As Boolean
        Get
            ' A formula is inverse either because an inversion reference has been set or because
            ' Create or the constructor flagged it. The flag alone covers the time before
            ' FromTable resolves the reference.
            Return mInversionReference IsNot Nothing Or mIsInverse
        End Get
    End Property

    ''' <summary>
    ''' Invertible only for a non-inverse key figure whose input mode resolves to "U". Every element
    ''' token up to the end must pass IsInvertableToken, and at least one of them must itself have
    ''' input mode "U". With no element tokens, lValid stays False and the function returns the
    ''' Boolean default False.
    ''' </summary>
    Public Overridable Function IsInvertable() As Boolean
        Dim eToken As QDbFormulaToken
        Dim lElement As QDbElement
        Dim lValueFound As Boolean = False
        Dim lValid As Boolean = False


        If Not IsInverse AndAlso IsKeyfigure AndAlso InputMode.ValueResolved = "U" Then
            For Each eToken In Tokens
                If TypeOf eToken.ModelObject Is QDbElement Then
                    lElement = eToken.ModelObject
                    lValid = IsInvertableToken(lElement)
                    If lValid Then
                        If lElement.InputMode.ValueResolved = "U" Then
                            lValueFound = True
                        End If
                    Else
                        ' The first rejected element ends the scan with lValid False, so a value
                        ' found earlier no longer counts.
                        Exit For
                    End If
                End If
            Next
        End If
        If lValid Then
            Return lValueFound
        End If
    End Function

    ''' <summary>
    ''' True for the inverse formula whose reference is the very formula that owns its group. It
    ''' marks the owner's own position inside the group, and the formula is treated as private and
    ''' cannot be edited.
    ''' </summary>
    Protected Overridable ReadOnly Property IsParentPositionIndicator() As Boolean
        Get
            Return InversionReference IsNot Nothing AndAlso InversionReference Is CType(Me, IQDFormulaInverse).GroupParent
        End Get
    End Property

    Public Overrides ReadOnly Property IsPrivate() As Boolean
        Get
            Return IsParentPositionIndicator
        End Get
    End Property
    ''' <summary>
    ''' Base rule accepts every element. Subclasses can override it to refuse operands that
    ''' IsInvertable should treat as blocking.
    ''' </summary>
    Protected Overridable Function IsInvertableToken(ByVal iElement As QDbElement) As Boolean
        Return True
    End Function

    Private mInversionReference As QDbElement = Nothing
    ''' <summary>
    ''' The reference can be set only once, and later assignments are ignored. Setting it also
    ''' replaces the text with a read-only text that names the referenced element.
    ''' </summary>
    Public Overridable Property InversionReference() As QDbElement
        Get
            Return mInversionReference
        End Get
        Set(ByVal Value As QDbElement)
            If mInversionReference Is Nothing Then
                mInversionReference = Value
                pText = New QDpTextReadOnly(Me, "Text", QDgGlobal.TextPool("ZTO", "(Inverse formula)") & " {0} ", New QDbElement() {Value})
            End If
        End Set
    End Property

    ''' <summary>
    ''' Every formula starts with call-late aggregation switched on. Inverse formulas are also
    ''' hidden with the "X" value.
    ''' </summary>
    Private Sub Init(ByVal iIsInverse As Boolean)
        pElementType = QDeElementType.Formula
        AggregationCallLate.Value = True
        mIsInverse = iIsInverse
        If iIsInverse Then
            Hidden.Value = "X"
        End If
    End Sub

    Protected Sub New(ByVal iIsInverse As Boolean)
        Init(iIsInverse)
    End Sub

    Protected Sub New(ByVal iUid As String, ByVal iIsInverse As Boolean)
        MyBase.New(iUid)
        Init(iIsInverse)
    End Sub

    ''' <summary>
    ''' Chooses and creates the concrete formula class for a directory row. An element type given in
    ''' SUBDEFTP wins. Without one, the type is derived from the row flags or from the
    ''' cross-reference table, and an exception is thrown when nothing matches.
    ''' </summary>
    Friend Shared Function Create(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iTables As Hashtable, ByVal iWithInit As Boolean) As QDbFormula
        Dim iFormula As QDbFormula
        Dim lHashedEltXRef As Hashtable
        Dim iElement As QDbElement = Nothing
        Dim eElementType0 As QDeElementType = QDeElementType.Nil

        eElementType0 = QDgEnum.ToElementType(isEltDir.SUBDEFTP)
        If (eElementType0 = QDeElementType.Nil) Then
            ' REUSABLE is checked after ISCELL, so a row that has both flags becomes a calculated
            ' key figure.
            If (isEltDir.ISCELL = QDgEnum.ToAbap(True)) Then
                eElementType0 = QDeElementType.Cell
            End If

            If (isEltDir.REUSABLE = QDgEnum.ToAbap(True)) Then
                eElementType0 = QDeElementType.CalculatedKeyfigure
            End If

            If eElementType0 = QDeElementType.Nil Then
                lHashedEltXRef = iTables(QDeTableName.HashedEltXRef)
                ' A UID found in the cross-reference table, either plain or with "F" appended,
                ' marks a structure member. For example, with "ABC" absent and "ABCF" present, the
                ' type is StructureMember.
                If lHashedEltXRef.ContainsKey(isEltDir.ELTUID) OrElse lHashedEltXRef.ContainsKey(isEltDir.ELTUID & "F") Then
                    eElementType0 = QDeElementType.StructureMember
                End If
            End If

            If eElementType0 = QDeElementType.Nil Then
                Throw New QDxElementException(String.Format("Unable to detect element type for Element {0} ({1})", isEltDir.TXTLG, isEltDir.ELTUID)) With {.Uid = isEltDir.ELTUID}
            End If
        End If

        Select Case eElementType0
            Case QDeElementType.CalculatedKeyfigure
                iElement = QDbCalculatedKeyfigure.Create(isEltDir.ELTUID)
            Case QDeElementType.Cell, QDeElementType.CellInverse
                iElement = QDbCellFormula.Create(isEltDir.ELTUID)
            Case QDeElementType.StructureMember, QDeElementType.FormulaInverse
                iElement = QDbStructureMemberFormula.Create(isEltDir.ELTUID, iWithInit)
            ' Sheet and Dimension create no element, so Nothing is returned for them.
            Case QDeElementType.Sheet
            Case QDeElementType.Dimension
        End Select

        ' Inverse types set the flag directly, bypassing the InversionReference setter. The
        ' reference itself is resolved later from the property row in FromTable.
        If eElementType0 = QDeElementType.CellInverse OrElse eElementType0 = QDeElementType.FormulaInverse Then
            CType(iElement, QDbFormula).mIsInverse = True
        End If

        iFormula = CType(iElement, QDbFormula)

        Return iFormula
    End Function

    Public Overridable Function ContainsSelectionReference() As Boolean
        Return FormulaLines.ContainsSelectionReference
    End Function

    Public Overridable Function ContainsFixOperator() As Boolean
        Return FormulaLines.ContainsFixOperator
    End Function

    ''' <summary>
    ''' Formula lines and tokens are emptied before the base element state, so no token is left
    ''' pointing at lines that are about to go.
    ''' </summary>
    Public Overrides Sub Clear()
        FormulaLines.Clear()
        ClearTokens()

        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' Disposes every cached token and drops the cache, so the next read of Tokens rebuilds it from
    ''' the formula lines.
    ''' </summary>
    Public Sub ClearTokens()
        If Not mTokens Is Nothing Then
            ' The loop ends only when the count reaches zero, so disposing a token must take it
            ' out of mTokens.
            Do While mTokens.Count > 0
                mTokens(0).Dispose()
            Loop

            mTokens = Nothing
            ' Clearing the current token here keeps the editor from holding a disposed token.
            CurrentToken = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A fresh directory row resets lines and tokens, so the calc rows that follow start from an
    ''' empty formula.
    ''' </summary>
    Friend Overrides Sub FromTable(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iElements As QDcElement)
        MyBase.FromTable(isEltDir, iElements)

        Clear()
    End Sub

    Protected Overrides Sub FromTable(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)
        MyBase.FromTable(isEltProp, iElements)

        'Corrected regarding the IsInverse-Property
        If IsInverse Then
            ' A missing HIENM only breaks into an attached debugger. The lookup below still runs
            ' with the empty key.
            If isEltProp.HIENM Is Nothing OrElse isEltProp.HIENM = "" Then
                If SysDiag.Debugger.IsAttached Then
                    SysDiag.Debugger.Break()
                End If
            End If
            ' For an inverse formula, HIENM names the formula it inverts and is looked up among
            ' the loaded elements.
            InversionReference = iElements(isEltProp.HIENM)
        Else
            ' A non-inverse formula whose HIENM equals its own UID is an inversion root. The flag,
            ' position and calculation hint kept here are used later by EndInit and
            ' FromTableMaPosit. ToTable writes HIENM this way.
            If isEltProp.HIENM = isEltProp.ELTUID Then
                mTempIsInversionRoot = True
                mTempInversionPosition = CInt(Val(isEltProp.MA_POSIT))
                mInverseFormulaCalculationHint.Value = isEltProp.MA_S_OBJ
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes sure lines and tokens are cleared only once per batch of FromTableInit calls.
    ''' FromTable resets it so the next load clears again.
    ''' </summary>
    Private mFormulaLinesInitialized As Boolean

    ''' <summary>
    ''' First pass over the calc rows. It creates one empty formula line per step, and the step-1
    ''' row also supplies the aggregation header. If FromTable for one row ran before FromTableInit
    ''' for the next, that next call would clear the lines already built.
    ''' </summary>
    Protected Overrides Sub FromTableInit(ByVal isCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC, ByVal iElements As QDcElement)
        Dim lStepNumber As Integer

        lStepNumber = QDgEnum.ToInteger(isCalc.STEPNR)

        If mFormulaLinesInitialized = False Then
            mFormulaLines.Clear()
            If Not mTokens Is Nothing Then
                mTokens.Clear()
            End If
            mFormulaLinesInitialized = True
        End If

        ' Only the step-1 row carries the header fields, and its OPERA value decides IsCorrect for
        ' all the rows that follow.
        If lStepNumber = 1 Then
            mAggregation.General = QDgEnum.ToAggregationType(isCalc.AGGRGEN)
            AggregationCallLate.AbapValue = isCalc.CALLATE
            AggregationException.AbapValue = isCalc.AGGREXC
            AggregationReference.AbapValue = isCalc.AGGRCHA
            AggregationReference2.AbapValue = isCalc.AGGRCHA2
            AggregationReference3.AbapValue = isCalc.AGGRCHA3
            AggregationReference4.AbapValue = isCalc.AGGRCHA4
            AggregationReference5.AbapValue = isCalc.AGGRCHA5
            AggregationExclude.AbapValue = isCalc.AGGREXCLUDE
            mSimple = QDgEnum.ToBoolean(isCalc.SIMPL)
            mIsExotic = QDgEnum.ToBoolean(isCalc.EXOT)
            mCurrencyFactor = QDgEnum.ToInteger(isCalc.WHFAC)
            mUnitFactor = QDgEnum.ToInteger(isCalc.MEFAC)
            IsCorrect = isCalc.OPERA <> "T"
        End If

        If IsCorrect Then
            ' The line is created with its step number as key, inside mFormulaLines. FromTable
            ' finds it later through FormulaLines(isCalc.STEPNR).
            Dim lFormulaLine As New QDbFormulaLine(isCalc.STEPNR, mFormulaLines)
        End If
    End Sub

    ''' <summary>
    ''' Second pass over the calc rows. A correct formula hands each row to its step's line. A
    ''' formula that is not correct builds the token list straight from the operand columns, so what
    ''' the user typed can still be shown and saved.
    ''' </summary>
    Protected Overrides Sub FromTable(ByVal isCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC, ByVal iElements As QDcElement)
        Dim eToken As QDbFormulaToken = Nothing

        Dim eString() As Char = Nothing
        Dim iPara1 As Integer = 0
        Dim iChar As Char = Nothing
        Dim iElement As IQDNamedObject = Nothing

        MyBase.FromTable(isCalc, iElements)

        If mFormulaLinesInitialized Then
            mFormulaLinesInitialized = False
        End If

        If IsCorrect Then
            ' The line for this step must already exist from FromTableInit.
            FormulaLines(isCalc.STEPNR).FromTable(isCalc, iElements)
        Else
            If mTokens Is Nothing Then
                mTokens = New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
                mTokens.CollectionParent = Me
                InsertFirstToken()
            End If

            ' Constant operands are split into one token per character, and "." becomes a decimal
            ' separator token. For example, "12.5" becomes the tokens 1, 2, separator, 5.
            eToken = QDbFormulaToken.FromTable(isCalc, iElements, False)
            If TypeOf eToken.ModelObject Is QDbValue Then
                eString = eToken.Text.ToCharArray
                For iPara1 = 0 To eString.Length - 1
                    iChar = eString(iPara1)

                    If CStr(iChar) = "." Then
                        eToken = New QDbFormulaTokenDecimalSeparator
                        eToken.Tokens = mTokens
                        mTokens.Add(eToken)
                    Else
                        iElement = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, iChar.ToString, QDmMetaBase.MetaFormula)
                        eToken = New QDbFormulaToken(iElement)
                        eToken.Tokens = mTokens
                        mTokens.Add(eToken)
                    End If
                Next
            Else
                eToken.Tokens = mTokens
                mTokens.Add(eToken)
            End If

            '2. Zeile
            eToken = New QDbFormulaTokenEmpty()
            ' An empty token follows each operand group, giving the editor an insertion point
            ' between entries.
            eToken.Tokens = mTokens
            mTokens.Add(eToken)

            ' The second operand is read only when OPER2 is present, with the same per-character
            ' splitting and a trailing empty token.
            If Not isCalc.OPER2 Is Nothing AndAlso isCalc.OPER2 <> "" Then
                eToken = QDbFormulaToken.FromTable(isCalc, iElements, True)
                If TypeOf eToken.ModelObject Is QDbValue Then
                    eString = eToken.Text.ToCharArray
                    For iPara1 = 0 To eString.Length - 1
                        iChar = eString(iPara1)

                        If CStr(iChar) = "." Then
                            eToken = New QDbFormulaTokenDecimalSeparator
                            eToken.Tokens = mTokens
                            mTokens.Add(eToken)
                        Else
                            iElement = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, iChar.ToString, QDmMetaBase.MetaFormula)
                            eToken = New QDbFormulaToken(iElement)
                            eToken.Tokens = mTokens
                            mTokens.Add(eToken)
                        End If
                    Next
                Else
                    eToken.Tokens = mTokens
                    mTokens.Add(eToken)
                End If

                eToken = New QDbFormulaTokenEmpty
                eToken.Tokens = mTokens
                mTokens.Add(eToken)
            End If

            ' Normalising after each row merges the empties between adjacent digits and collapses
            ' repeated empties.
            ProcessEmptyTokens()

        End If
    End Sub

    ''' <summary>
    ''' Writes calc rows. A correct formula writes one row per formula line, each carrying the full
    ''' aggregation header. Otherwise, non-empty tokens are written two per row, numbered from 001.
    ''' Returns True in both cases.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALCTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim eToken As QDbFormulaToken = Nothing


        Dim lSuccess As Boolean = True
        Dim lFixedToken As QDcFormulaToken = New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)

        Dim lCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC = Nothing

        Dim lNumber As Integer = 0

        If IsCorrect Then
            For Each lFormulaLine As QDbFormulaLine In mFormulaLines
                lCalc = New com.sap.bi.et.Communication.RZX0.RSZ_X_CALC
                lCalc.ELTUID = UidGet(iToTableInfo)
                lCalc.AGGRGEN = QDgEnum.ToAbap(mAggregation.General)
                lCalc.AGGREXC = AggregationException.AbapValue
                lCalc.AGGRCHA = AggregationReference.AbapValue
                ' References 2 to 5 and the exclude flag are written only when the aggregation
                ' exception allows them. Otherwise those columns are left blank.
                Dim lCheckAllowed As Boolean = QDpAggregationException.IsMultiFAGGRAllow(AggregationException.Value)
                lCalc.AGGRCHA2 = IIf(lCheckAllowed, AggregationReference2.AbapValue, "")
                lCalc.AGGRCHA3 = IIf(lCheckAllowed, AggregationReference3.AbapValue, "")
                lCalc.AGGRCHA4 = IIf(lCheckAllowed, AggregationReference4.AbapValue, "")
                lCalc.AGGRCHA5 = IIf(lCheckAllowed, AggregationReference5.AbapValue, "")
                lCalc.AGGREXCLUDE = IIf(lCheckAllowed, AggregationExclude.AbapValue, "")

                lCalc.CALLATE = ""
                ' CALLATE stays blank unless the subclass allows call-late, since CallLateAllowed
                ' returns False in this class.
                If CallLateAllowed() Then
                    lCalc.CALLATE = AggregationCallLate.AbapValue
                End If
                lCalc.SIMPL = QDgEnum.ToAbap(mSimple)
                lCalc.EXOT = QDgEnum.ToAbap(mIsExotic)
                lCalc.WHFAC = QDgEnum.ToAbap(mCurrencyFactor)
                lCalc.MEFAC = QDgEnum.ToAbap(mUnitFactor)
                ' A row is added only when its line reports success.
                If lFormulaLine.ToTable(lCalc, iToTableInfo) Then
                    itCalc.Add(lCalc)
                End If
            Next
        Else
            ' Without valid lines, the melted token list is saved as it stands.
            lFixedToken = QDbFormulaToken.MeltTokens(Tokens)

            For Each eToken In lFixedToken
                If Not TypeOf eToken Is QDbFormulaTokenEmpty Then
                    ' lSuccess toggles on each non-empty token, so odd tokens open a new row and
                    ' even tokens fill its second slot. For melted tokens A, +, B: A opens row 001
                    ' with False, + goes into 001 with True, and B opens row 002 with False.
                    ' FromTable reads these slots back as OPER and OPER2.
                    lSuccess = Not lSuccess

                    If Not lSuccess Then
                        lCalc = New com.sap.bi.et.Communication.RZX0.RSZ_X_CALC
                        lNumber += 1

                        lCalc.ELTUID = UidGet(iToTableInfo)
                        lCalc.AGGRGEN = QDgEnum.ToAbap(mAggregation.General)
                        lCalc.AGGREXC = AggregationException.AbapValue
                        lCalc.AGGRCHA = AggregationReference.AbapValue
                        lCalc.AGGRCHA2 = AggregationReference2.AbapValue
                        lCalc.AGGRCHA3 = AggregationReference3.AbapValue
                        lCalc.AGGRCHA4 = AggregationReference4.AbapValue
                        lCalc.AGGRCHA5 = AggregationReference5.AbapValue
                        lCalc.AGGREXCLUDE = AggregationExclude.AbapValue

                        lCalc.CALLATE = QDgEnum.ToAbap(mCalculateAfterAggregation)
                        lCalc.SIMPL = QDgEnum.ToAbap(mSimple)
                        lCalc.EXOT = QDgEnum.ToAbap(mIsExotic)
                        lCalc.WHFAC = QDgEnum.ToAbap(mCurrencyFactor)
                        lCalc.MEFAC = QDgEnum.ToAbap(mUnitFactor)
                        ' STEPNR is written as a three-digit step, for example 1 becomes the 001
                        ' form that FormulaLines keys use.
                        lCalc.STEPNR = QDgEnum.ToAbap(lNumber, 3)

                        itCalc.Add(lCalc)
                    End If

                    eToken.ToTable(lCalc, iToTableInfo, lSuccess)
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the inversion links into the property row after the base fields. An inverse formula
    ''' stores its reference. An inversion root stores itself as HIENM together with its one-based
    ''' position.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lReturn As Boolean = MyBase.ToTable(isEltProp, iToTableInfo)

        If lReturn Then
            If IsInverse Then
                isEltProp.HIENM = InversionReference.UidGet(iToTableInfo)
                isEltProp.HIENMFLAG = QDgEnum.ToAbap(QDeLowHighFlag.UID)
            Else
                ' Inversion-root data is written only for formulas that support inverse groups and
                ' when the IsInverseFormulaV2 capability is set.
                If TypeOf Me Is IQDFormulaInverse AndAlso QDgCapabilities.IsInverseFormulaV2() Then
                    Dim lGroup As QDcElement = CType(Me, IQDFormulaInverse).Group
                    If lGroup.Count > 0 Then
                        isEltProp.MA_S_OBJ = mInverseFormulaCalculationHint.Value
                    End If
                    If InputMode.ValueResolved() = "U" Then
                        Dim li As Integer = -1
                        ' Finds the group member that inverts this formula. A structure member
                        ' formula uses that member's index in the group. A cell formula uses the
                        ' position the group reports for that member.
                        For it As Integer = 0 To lGroup.Count - 1
                            Dim lInverseFormula As IQDFormulaInverse = lGroup(it)
                            If lInverseFormula.InversionReference Is Me Then
                                If TypeOf Me Is QDbStructureMemberFormula Then
                                    li = it
                                    Exit For
                                ElseIf TypeOf Me Is QDbCellFormula Then
                                    li = lInverseFormula(lInverseFormula)
                                    Exit For
                                End If
                            End If
                        Next
                        If li >= 0 Then
                            ' The position is stored one-based, so a group index of 2 is written
                            ' as "3". Writing its own UID as HIENM lets FromTable recognise the
                            ' root when the row is read back.
                            isEltProp.MA_POSIT = (li + 1).ToString()
                            isEltProp.HIENM = UidGet(iToTableInfo)
                            isEltProp.HIENMFLAG = QDgEnum.ToAbap(QDeLowHighFlag.UID)
                        End If
                    End If
                End If
            End If
        End If

        Return lReturn
    End Function

    ''' <summary>
    ''' Deleting a formula puts only the formula itself on the delete list.
    ''' </summary>
    Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement)
        cDeleteList.Add(Me, True)
    End Sub

    ''' <summary>
    ''' Keeps only the kinds of referenced elements that are tracked as usages: structure members,
    ''' cells (except a cell whose coordinate is this formula), calculated and restricted key
    ''' figures, and variables of type "4".
    ''' </summary>
    Private Sub UsingRefreshAdd(ByVal iElement As QDbElement, ByVal cElements As QDcElement)
        Const lAdd As Boolean = True

        If TypeOf iElement Is IQDStructureMember = lAdd Then
            cElements.Add(iElement, False)
        ElseIf TypeOf iElement Is IQDCell = lAdd Then
            Dim lCell As IQDCell: lCell = CType(iElement, IQDCell)
            ' A cell positioned on this formula is left out, so the formula does not record its
            ' own cell as a usage.
            If lCell.Coordinate1 IsNot Me AndAlso lCell.Coordinate2 IsNot Me Then
                cElements.Add(iElement, False)
            End If
        ElseIf TypeOf iElement Is QDbCalculatedKeyfigure OrElse TypeOf iElement Is QDbRestrictedKeyfigure = lAdd Then
            cElements.Add(iElement, False)
        ElseIf TypeOf iElement Is QDbVariable = lAdd AndAlso CType(iElement, QDbVariable).VariableType.ValueResolved = "4" Then
            cElements.Add(iElement, False)
        End If
    End Sub

    ''' <summary>
    ''' Scratch collection reused and cleared on every UsingRefreshGet call.
    ''' </summary>
    Private dz As QDcElement
    ''' <summary>
    ''' Collects newly referenced elements from the authoritative form, formula lines when correct
    ''' and tokens otherwise, and puts the currently recorded usages into the old set. Both sets
    ''' pass through the same filter.
    ''' </summary>
    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, ByVal eElementsNew As QDcElement)
        Dim eElement As QDbElement
        If dz Is Nothing Then dz = New QDcElement(QDgGlobal.DisplayClassAndMethod & "- old elements")
        dz.Clear()

        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)

        If IsCorrect Then
            FormulaLines.ElementsGet(dz, GetType(QDbElement))
            For Each eElement In dz
                UsingRefreshAdd(eElement, eElementsNew)
            Next
        Else
            Tokens.ElementsGet(dz, GetType(QDbElement))
            For Each eElement In dz
                UsingRefreshAdd(eElement, eElementsNew)
            Next
        End If

        For Each eElement In [Using]
            UsingRefreshAdd(eElement, eElementsOld)
        Next
    End Sub

    ''' <summary>
    ''' Appends the parsed formula string so debug output shows its content.
    ''' </summary>
    Public Overrides ReadOnly Property _Debug() As String
        Get
            Return MyBase._Debug & " " & Parse.ToString
        End Get

    End Property
    ''' <summary>
    ''' Adds the parsed formula as a node ahead of the nodes the base adds.
    ''' </summary>
    Protected Overrides Sub DebugTreeNode(ByVal iParent As QDbProtocolNode)
        Dim lFormulaString As String = Parse.ToString
        iParent.Nodes.Add(New QDbProtocolNode(lFormulaString))
        MyBase.DebugTreeNode(iParent)
    End Sub


    ''' <summary>
    ''' Only the object name is specific to formulas. Other description types come from the base.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Description = QDgGlobal.TextPool("168", "Formula")
                Case Else
                    Description = MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Formulas report no dependency collection here.
    ''' </summary>
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Whether the formula is a key figure depends on its lines, so an empty formula gets whatever
    ''' the line collection reports for no lines.
    ''' </summary>
    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            Return FormulaLines.IsKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' In the operands area it hides skipped and inverse formulas. In the operators area it lists
    ''' the operator catalog grouped under group nodes. Other areas go to the base.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim lFormulaOperator As QDbFormulaOperator
        Dim lViewNode As QDbViewNode
        Dim lOperatorGroupView As QDbViewNode = Nothing
        Dim lOperatorGroup As QDbValue = Nothing
        Dim lAreaType As QDeAreaType = iDisplayContext.AreaType

        Select Case lAreaType
            Case QDeAreaType.FormulaOperands
                ' A skipped formula jumps to the exit without assigning a result, so the enum's
                ' default value is returned.
                If iDisplayContext.SkipElements(False).Contains(CType(Me, QDbElement)) Then
                    GoTo exit_
                End If
                If IsInverse Then
                    Return QDeToDisplayResult.Suppress
                End If
            Case QDeAreaType.FormulaOperators
                For Each lFormulaOperator In Operators
                    ' For reusable formulas the five operators %CT, %XT, %YT, %GT and %RT are left
                    ' out. For other formulas every operator passes this check.
                    If Not Reusable OrElse
                        lFormulaOperator.Key <> "%CT" AndAlso
                        lFormulaOperator.Key <> "%XT" AndAlso
                        lFormulaOperator.Key <> "%YT" AndAlso
                        lFormulaOperator.Key <> "%GT" AndAlso
                        lFormulaOperator.Key <> "%RT" Then

                        ' A new group node starts whenever the operator's group changes from the
                        ' previous one. This relies on LoadOperators keeping each group's
                        ' operators next to each other.
                        If Not lOperatorGroup Is lFormulaOperator.OperatorGroup Then
                            lOperatorGroup = lFormulaOperator.OperatorGroup
                            lOperatorGroupView = QDbViewNode.Create(iDisplayContext, lOperatorGroup.Name)
                            lOperatorGroupView.Text = lOperatorGroup.Text.Value
                            cView.Add(lOperatorGroupView, -1)
                        End If

                        ' Hidden operators, including those hidden by LoadOperators, get no node.
                        If Not lFormulaOperator.Hidden Then
                            lViewNode = lFormulaOperator.ToDisplayViewGet(iDisplayContext, "")
                            ToDisplayHeader = lFormulaOperator.ToDisplayHeader(CType(lViewNode, IQDView), iDisplayContext)
                            Select Case ToDisplayHeader
                                Case QDeToDisplayResult.Display
                                    cView.Add(CType(lViewNode, IQDView), -1)
                                Case QDeToDisplayResult.Suppress
                                    lViewNode.Dispose()
                            End Select

                            lViewNode.IconId = QDgConstants.IconId.Value
                            lOperatorGroupView.Add(lViewNode, -1)
                        End If
                    End If
                Next
                ' The operators area ends here, so the result is whatever the last shown operator
                ' returned, or the default when none was shown.
                GoTo exit_
        End Select

        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
exit_:
    End Function

    ''' <summary>
    ''' A formula that can carry inverse formulas shows its group of inverse formulas in the
    ''' formula-group area, together with its expansion state. In formula-display and
    ''' property-selector areas it adds nothing and returns Display. Elsewhere the base handles it.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim lDisplayType As QDeAreaType = iDisplayContext.AreaType
        Dim lResult As QDeToDisplayResult = QDeToDisplayResult.Display

        ' The group branch is taken only for a non-inverse formula with an inverse group, shown in
        ' the formula-group area.
        If Not TypeOf Me Is IQDFormulaInverse OrElse
            lDisplayType <> QDeAreaType.FormulaGroup OrElse
            IsInverse Then

            If QDgGlobal.AreaChecks.AreaIsFormulaDisplay(iDisplayContext) OrElse
                QDgGlobal.AreaChecks.AreaIsPropertySelector(iDisplayContext.AreaType) Then
            Else
                lResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
            End If
        Else
            'Formula-Group
            Dim lGroup As QDcElement = CType(Me, IQDFormulaInverse).Group
            ' An empty group still counts as displayed, so the formula node stays visible.
            If lGroup.Count = 0 Then
                lResult = QDeToDisplayResult.Display
            Else
                lResult = lGroup.ToDisplay(cView, iDisplayContext)
                cView.Expanded = Expanded(QDeAreaType.FormulaGroup)
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Decides the formula-specific commands and then lets the base refine the result.
    ''' "CreateInverseFormulas" is the exception and is decided here alone.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Dim lCommandAllowed As Boolean = True

        Select Case iCommand.Name
            Case "Cut"
                ToCommandAllowed(True, cResult)

            Case "Copy"
                ' Inverse formulas cannot be copied. Cut and paste stay allowed.
                ToCommandAllowed(Not IsInverse, cResult)

            Case "Paste"
                ToCommandAllowed(True, cResult)

            Case "RemoveModelObject"
                If iCommand.Name = "RemoveModelObject" Then

                    ' In the operands list a formula cannot be removed, only referenced.
                    ToCommandAllowed(Not iCommandContext.AreaType = QDeAreaType.FormulaOperands, cResult)

                End If

            Case "ViewProperties"
                ToCommandAllowed(True, cResult)

            Case "CreateInverseFormulas"
                ToCommandAllowed(IsInvertable, cResult)
                ' The base check is skipped, so IsInvertable is the only rule for this command.
                lCommandAllowed = False

            Case "EditElement"
                ' Parent-position indicators and formulas with unsupported operators cannot be
                ' opened for editing.
                ToCommandAllowed(Not IsParentPositionIndicator AndAlso IsEditable, cResult)

            Case Else
                ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)

        End Select

        If lCommandAllowed Then MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Formulas provide no property parent here, and this returns Nothing for every property.
    ''' </summary>
    Public Overridable Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object Implements IQDPropertyProvider.PropertyParent
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps the interface's Name onto the base element's Name value in both directions.
    ''' </summary>
    Private Property IQDProperties_Name() As String Implements IQDProperties.Name
        Get
            Return MyBase.Name.Value
        End Get
        Set(ByVal Value As String)
            MyBase.Name.Value = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Text() As QDpText
        Get
            Return MyBase.Text
        End Get
    End Property


    ''' <summary>
    ''' Expands the root line "001" into eTokenList, creating the list when Nothing is passed. With
    ''' no lines the function returns the Boolean default False and leaves the list unchanged.
    ''' </summary>
    Public Function ToTokenList(ByRef eTokenList As QDcFormulaToken) As Boolean
        If eTokenList Is Nothing Then eTokenList = New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
        If FormulaLines.Count > 0 Then
            ToTokenList = FormulaLines("001").ToTokenList(eTokenList, Nothing, False)
        End If
    End Function


    ''' <summary>
    ''' The leading empty token cannot be deleted, so there is always an insertion point before the
    ''' first real token.
    ''' </summary>
    Private Sub InsertFirstToken()
        'Insert First Token
        Dim eFormulaToken As New QDbFormulaTokenEmpty
        eFormulaToken.Tokens = mTokens
        eFormulaToken.Deletable = False
        mTokens.Insert(0, eFormulaToken)
    End Sub

    ''' <summary>
    ''' Turns the edited tokens back into formula lines. Empty tokens are dropped, the rest are
    ''' melted and mapped to parser tokens, then parsed. A parse error only sets IsCorrect to False
    ''' and keeps the tokens. Returns True only when ToFormulaLine succeeds.
    ''' </summary>
    Public Function TokensToFormulaLines() As Boolean
        Dim lConsistent As Boolean = False                          'Indicates whether the created formula contains minor errors

        Dim lFixedToken As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)
        Dim eToken As QDbFormulaToken = Nothing
        Dim lTokenCount As Integer = 0
        Dim lParseTokens As ArrayList = Nothing
        Dim lSyntaxTree As BExCommon.FormulaParser.SYMBOL = Nothing


        If Not Tokens Is Nothing Then
            While lTokenCount < Tokens.Count
                eToken = Tokens(lTokenCount)
                If Not TypeOf eToken Is QDbFormulaTokenEmpty Then
                    lFixedToken.Add(eToken)
                End If
                lTokenCount = lTokenCount + 1
            End While

            ' Melting merges adjacent tokens, for example digit tokens into one value, before they
            ' go to the parser.
            lFixedToken = QDbFormulaToken.MeltTokens(lFixedToken)

            'Main part: ToParseTokens
            lParseTokens = ToParseTokens(lFixedToken)

            'Parse
            If Not lParseTokens Is Nothing Then
                lSyntaxTree = CType(New FormulaParser.syntax(), BExCommon.FormulaParser.Parser).Parse(lParseTokens)
            End If

            ' An error symbol leaves the existing formula lines as they are. IsCorrect False then
            ' makes saving use the tokens.
            If TypeOf lSyntaxTree Is BExCommon.FormulaParser.[error] Then
                IsCorrect = False
            Else
                IsCorrect = True
                ' IsCorrect is set before the lines are rebuilt, so it is True even when
                ' ToFormulaLine then fails and the function returns False.
                If ToFormulaLine(lSyntaxTree) Then
                    lConsistent = True
                End If
            End If

        End If

        Return lConsistent
    End Function

    Public Function ToParseTokens() As ArrayList
        Return ToParseTokens(Tokens)
    End Function

    ''' <summary>
    ''' Maps each formula token to the parser token for its type, with operator classes split by
    ''' priority. The parser's precedence therefore comes from the token types.
    ''' </summary>
    Public Function ToParseTokens(ByVal iFormulaTokens As QDcFormulaToken) As ArrayList
        Dim i As Integer
        Dim lLexer As BExCommon.FormulaParser.Lexer = New FormulaParser.tokens()
        Dim lList As ArrayList = New ArrayList()
        Dim eFormulaToken As QDbFormulaToken = Nothing
        Dim eToken As BExCommon.FormulaParser.TOKEN = Nothing

        For i = 0 To iFormulaTokens.Count - 1
            eFormulaToken = iFormulaTokens(i)
            eToken = Nothing
            Select Case eFormulaToken.TokenType(False)
                Case QDeTokenType.CLOSING_BRACKET
                    eToken = New FormulaParser.CLOSING_BRACKET(lLexer)
                Case QDeTokenType.COMMA
                    eToken = New FormulaParser.COMMA(lLexer)
                Case QDeTokenType.FUNCTION
                    eToken = New FormulaParser.[FUNCTION](lLexer)
                Case QDeTokenType.OPENING_BRACKET
                    eToken = New FormulaParser.OPENING_BRACKET(lLexer)
                Case QDeTokenType.OPERAND
                    eToken = New FormulaParser.OPERAND(lLexer)
                Case QDeTokenType.OPERATOR_PRIO_1
                    eToken = New FormulaParser.OPERATOR_PRIO_1(lLexer)
                Case QDeTokenType.OPERATOR_PRIO_2
                    eToken = New FormulaParser.OPERATOR_PRIO_2(lLexer)
                Case QDeTokenType.OPERATOR_PRIO_3
                    eToken = New FormulaParser.OPERATOR_PRIO_3(lLexer)
                Case QDeTokenType.OPERATOR_PRIO_4
                    eToken = New FormulaParser.OPERATOR_PRIO_4(lLexer)
                Case QDeTokenType.OPERATOR_UNARY
                    eToken = New FormulaParser.OPERATOR_UNARY(lLexer)
                Case QDeTokenType.ERROR
                    ' Error tokens are passed on as operands, so a corrupt entry still takes an
                    ' operand's place in the parse.
                    eToken = New FormulaParser.OPERAND(lLexer)
                Case Else
                    ' A token of unknown type is logged and left out of the parser input.
                    com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "unknown TokenType for Token: " & eFormulaToken.Name, "")
            End Select

            If Not eToken Is Nothing Then
                ' Each parser token keeps its source token and text, so parse results can point
                ' back to the token the user entered.
                eToken.TokenSource = CType(eFormulaToken, BExCommon.FormulaParser.ITokenSource)
                eToken.yytext = eFormulaToken.Text
                lList.Add(eToken)
            End If

        Next

        Return lList
    End Function

    ''' <summary>
    ''' Replaces all formula lines with a single root line "001" built from the syntax tree. This
    ''' matches the key that ToTokenList expands.
    ''' </summary>
    Public Function ToFormulaLine(ByVal iSymbol As BExCommon.FormulaParser.SYMBOL) As Boolean
        Dim eFormulaLine As QDbFormulaLine

        'Attention: State CurrentToken
        FormulaLines.Clear()
        Dim lLine As String = "001"

        eFormulaLine = New QDbFormulaLine(lLine, FormulaLines)

        ToFormulaLine = eFormulaLine.ToFormulaLine(iSymbol)
    End Function

    ''' <summary>
    ''' Normalises the empty tokens in three ordered steps inside one BeginInit/EndInit batch. The
    ''' trailing empty token must exist before the pairs are cleaned, and the links are rebuilt last
    ''' because the removals change the neighbours.
    ''' </summary>
    Public Sub ProcessEmptyTokens()
        Tokens.BeginInit()

        ProcessLastToken()              'Handle last Empty-Token
        ClearEmptyTokens()              'Remove &-Empty-Tokens
        UpdateTokenReferences()         'Refresh the reference between an Element and its EmptyToken

        Tokens.EndInit()
    End Sub

    ''' <summary>
    ''' Scans the list and removes redundant empty tokens: repeated empties, empties inside a
    ''' number, and empties between a function and its opening bracket. The token at index 0 is
    ''' never removed because it has no predecessor.
    ''' </summary>
    Private Sub ClearEmptyTokens()
        Dim eCur As QDbFormulaToken = Nothing
        Dim eLast As QDbFormulaToken = Nothing
        Dim eNext As QDbFormulaToken = Nothing
        Dim lPos As Integer = 0
        Dim lDecrPos As Boolean = True

        Tokens.BeginInit()

        'block structure of value insertion:
        '   ____empty_______ ---value--- ____empty______ ---value---

        While lPos < Tokens.Count
            lDecrPos = True

            eCur = Tokens(lPos)
            If lPos > 0 Then
                eLast = Tokens(lPos - 1)
            End If
            If lPos < Tokens.Count - 1 Then
                eNext = Tokens(lPos + 1)
            End If

            If Not eLast Is Nothing Then
                If TypeOf eCur Is QDbFormulaTokenEmpty Then
                    ' A run of empties collapses to the first one. For example, [E, E, A] becomes
                    ' [E, A].
                    If TypeOf eLast Is QDbFormulaTokenEmpty Then
                        '1. kik:kik:kik
                        If TypeOf eCur Is QDbFormulaTokenEmpty Then
                            Tokens.Remove(eCur)
                            ' After a removal the scan steps back one place, so the previous token
                            ' is checked again before the token that moved into the removed slot.
                            lPos = lPos - 1
                            lDecrPos = False
                        End If
                        '2. com:val:val
                    ElseIf TypeOf eLast.ModelObject Is QDbValue Then
                        ' An empty between a value and another value or separator is removed, so
                        ' "1 _ 2" becomes the single number "12" when melted.
                        If Not eNext Is Nothing Then
                            If TypeOf eNext.ModelObject Is QDbValue OrElse TypeOf eNext Is QDbFormulaTokenDecimalSeparator Then
                                Tokens.Remove(eCur)
                                lPos = lPos - 1
                                lDecrPos = False
                            End If
                        End If
                        '3. com:com:val:val
                    ElseIf TypeOf eLast Is QDbFormulaTokenDecimalSeparator Then
                        ' After a decimal separator, an empty before a digit or another separator
                        ' is removed, keeping "1", ".", "5" together.
                        If Not eNext Is Nothing Then
                            If TypeOf eNext.ModelObject Is QDbValue OrElse TypeOf eNext Is QDbFormulaTokenDecimalSeparator Then
                                Tokens.Remove(eCur)
                                lPos = lPos - 1
                                lDecrPos = False
                            End If
                        End If
                        '4. fun:bro
                    ElseIf eLast.TokenType(False) = QDeTokenType.FUNCTION Then
                        ' An empty between a function token and its opening bracket is removed, so
                        ' the bracket directly follows the function.
                        If Not eNext Is Nothing Then
                            If TypeOf eNext Is QDbFormulaTokenBracketOpen Then
                                Tokens.Remove(eCur)
                                lPos = lPos - 1
                                lDecrPos = False
                            End If
                        End If
                    End If
                End If
            End If

            ' The neighbours are reset on every pass, so a value from the previous position is
            ' never reused.
            eLast = Nothing
            eNext = Nothing
            If lDecrPos Then
                lPos = lPos + 1
            End If
        End While

        Tokens.EndInit()
    End Sub

    ''' <summary>
    ''' Rebuilds the links between tokens and their empty tokens. Each empty token after the first
    ''' becomes the EmptyToken of the token before it, and that token becomes its ParentToken. The
    ''' leading empty token has no parent.
    ''' </summary>
    Private Sub UpdateTokenReferences()
        Dim eCur As QDbFormulaToken = Nothing
        Dim eLast As QDbFormulaToken = Nothing
        Dim eNext As QDbFormulaToken = Nothing
        Dim lPos As Integer = 0
        Dim eEmptyToken As QDbFormulaTokenEmpty = Nothing

        'block structure of value insertion:
        '   ____empty_______ ---value--- ____empty______ ---value---

        While lPos < Tokens.Count
            eCur = Tokens(lPos)
            If lPos > 0 Then eLast = Tokens(lPos - 1)
            If lPos < Tokens.Count - 1 Then eNext = Tokens(lPos + 1)
            ' Every token first loses its old link, so stale links from before the removals
            ' disappear. A later empty token then sets the link on its predecessor again.
            eCur.EmptyToken = Nothing

            If Not eLast Is Nothing Then
                If TypeOf eCur Is QDbFormulaTokenEmpty Then
                    eEmptyToken = eCur
                    eEmptyToken.ParentToken = eLast
                    eLast.EmptyToken = eEmptyToken
                End If
            End If

            eLast = Nothing
            eNext = Nothing
            lPos = lPos + 1
        End While
    End Sub

    ''' <summary>
    ''' Appends an empty token when the list does not end in one, giving an insertion point after
    ''' the last entry. An empty list gets nothing.
    ''' </summary>
    Private Sub ProcessLastToken()
        Dim lLast As QDbFormulaToken = Nothing
        Dim eLastEmpty As New QDbFormulaTokenEmpty

        If Tokens.Count > 0 Then
            lLast = Tokens(Tokens.Count - 1)
            eLastEmpty.Tokens = lLast.Tokens
            If Not TypeOf lLast Is QDbFormulaTokenEmpty Then
                Tokens.Add(eLastEmpty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the text of the first formula line, or "" when there are no lines.
    ''' </summary>
    Public Function Parse() As String
        Parse = ""
        If FormulaLines.Count > 0 Then
            Parse = FormulaLines(0).Parse
        End If
    End Function

    ''' <summary>
    ''' Base formulas do not write call-late aggregation. Subclasses that return True let ToTable
    ''' write AggregationCallLate.
    ''' </summary>
    Public Overridable Function CallLateAllowed() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Creates one inverse formula for each invertible operand that does not have one yet. Nothing
    ''' is created when the formula can be inverted automatically or is not invertible.
    ''' </summary>
    Public Sub CreateInverseFormula(Optional ByVal iAreaType As QDeAreaType = Nothing)
        Dim lDeps As QDcElement = New QDcElement(QDgGlobal.DisplayClassAndMethod)
        Dim lFormula As IQDFormulaInverse = CType(Me, IQDFormulaInverse)
        If Not AutoInversionPossible() AndAlso lFormula.IsInvertable Then
            lDeps = lFormula.GetInvertableTokens
            If (QDgCapabilities.IsInverseFormulaV2) Then
                ' With the V2 capability and the query's calculation hint set, the formula adds
                ' itself, which produces the parent-position indicator.
                Dim lQuery As QDbQuery = Parent(QDeElementType.Query)
                If lQuery IsNot Nothing AndAlso
                    lQuery.InputModeCalculationHint.Value Then
                    lDeps.Add(Me, False)
                End If
            End If
            ' Operands already covered by an inverse formula in the group are dropped, so repeated
            ' calls add only the missing ones.
            For Each lElement As QDbElement In CType(Me, IQDFormulaInverse).Group

                If TypeOf lElement Is IQDFormulaInverse Then
                    Dim lInverseFormula As IQDFormulaInverse = CType(lElement, IQDFormulaInverse)
                    If lInverseFormula.IsInverse AndAlso lDeps.Contains(lInverseFormula.InversionReference) Then
                        lDeps.Remove(lInverseFormula.InversionReference)
                    End If
                End If
            Next
            ' Each new inverse formula gets its reference and is linked into the group both ways.
            ' FocusOnNextRefresh is set only when an area other than Nil is given.
            For Each iElement As QDbElement In lDeps
                Dim lFormulaInverse As IQDFormulaInverse = lFormula.CreateInverse
                lFormulaInverse.InversionReference = iElement
                lFormula.GroupAdd(lFormulaInverse)
                lFormulaInverse.GroupParent = lFormula
                If iAreaType <> QDeAreaType.Nil Then
                    CType(lFormulaInverse, QDbElement).FocusOnNextRefresh = iAreaType
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes the group members whose reference is this formula, that is, the parent-position
    ''' indicator.
    ''' </summary>
    Public Sub RemoveInverseFormulaV2()
        Dim lInverseFormula As IQDFormulaInverse = CType(Me, IQDFormulaInverse)
        For Each lElement As IQDFormulaInverse In lInverseFormula.Group
            If lElement.InversionReference Is Me Then
                lInverseFormula.GroupRemove(lElement)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes inverse formulas that have no content. With iAll False, the empty ones whose
    ''' referenced operand still has input mode "U" are kept.
    ''' </summary>
    Public Sub RemoveEmptyInverseFormula(ByVal iAll As Boolean)
        Dim lInverseFormula As IQDFormulaInverse = CType(Me, IQDFormulaInverse)
        Dim lGroup As QDcElement = lInverseFormula.Group

        If lGroup IsNot Nothing Then
            ' Iterating a snapshot lets Remove change the group during the loop.
            For Each lElement As QDbFormula In lGroup.ToArray()
                If lElement.IsInverse AndAlso lElement.IsInitial Then
                    If iAll OrElse
                        CType(lElement, IQDFormulaInverse).InversionReference.InputMode.ValueResolved <> "U" Then
                        lElement.Remove(New QDbDeleteInfo(QDeMode.Single, QDeAreaType.Nil), Nothing)
                    End If
                End If
            Next
        End If

        ' The owner is redisplayed even when nothing was removed.
        CType(lInverseFormula, QDbFormula).OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
    End Sub

    ''' <summary>
    ''' Follows input-mode changes after loading. Mode "U" creates the missing inverse formulas, and
    ''' any other mode removes all empty ones. While Initializing nothing happens, so loading does
    ''' not rebuild groups.
    ''' </summary>
    Private Sub InputModeChangedHandler(ByVal iSource As Object, ByVal iE As QDaEventArgs) Handles pInputMode.ValueChanged

        'In some cases when the correction remove the formulas the input mode value is changed event if the object is not epmpty
        If Not Initializing Then
            If InputMode.ValueResolved = "U" Then
                Me.CreateInverseFormula(QDeAreaType.Nil)
            Else
                RemoveEmptyInverseFormula(True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' True only for a single-line unary %GT, %XT or %YT formula whose operand is the same kind as
    ''' the formula: cell on cell, or structure member on structure member.
    ''' </summary>
    Public Function AutoInversionPossible() As Boolean
        Dim lFormulaLine As QDbFormulaLine
        Dim lResult As Boolean = False

        'Exclude all complicated formulas
        If FormulaLines.Count = 1 Then
            lFormulaLine = FormulaLines(0)
            If lFormulaLine.Operand2 Is Nothing Then
                If lFormulaLine.Operator.Name = "%GT" OrElse
                    lFormulaLine.Operator.Name = "%XT" OrElse
                    lFormulaLine.Operator.Name = "%YT" Then
                    lResult = ((TypeOf Me Is IQDCell AndAlso TypeOf lFormulaLine.Operand1 Is IQDCell) OrElse (TypeOf Me Is IQDStructureMember AndAlso TypeOf lFormulaLine.Operand1 Is IQDStructureMember))
                End If
            End If
        End If

        Return lResult
    End Function
    ''' <summary>
    ''' Load-time state. FromTable marks an inversion root here, EndInit resolves its
    ''' parent-position indicator, and FromTableMaPosit then places that indicator and clears it.
    ''' </summary>
    Private mTempIsInversionRoot As Boolean
    Private mTempInversionPosition As Integer
    Private mTempFormulaInverse As IQDFormulaInverse = Nothing
    ''' <summary>
    ''' Calculation hint read from MA_S_OBJ and written back only while the inverse group has
    ''' members.
    ''' </summary>
    Protected mInverseFormulaCalculationHint As QDpText = New QDpText(Me, "InverseFormulaCalculationHint")
    ''' <summary>
    ''' With the V2 capability, gives an inversion root its parent-position indicator before base
    ''' initialisation ends. It looks first in the group, then among the usages of the parent
    ''' structure or area, and otherwise creates one. The selector and the query's calculation hint
    ''' are then refreshed.
    ''' </summary>
    Public Overrides Sub EndInit()
        Dim lRefreshCorrection As Boolean
        Dim lRoot As QDbElement
        Dim lSaveFalg As Boolean = False

        If (QDgCapabilities.IsInverseFormulaV2) Then
            If TypeOf Me Is IQDFormulaInverse Then
                Dim lInverseFormula As IQDFormulaInverse = CType(Me, IQDFormulaInverse)
                If mTempIsInversionRoot Then
                    For Each lElem As IQDFormulaInverse In lInverseFormula.Group()
                        If lElem.IsParentPositionIndicator Then
                            mTempFormulaInverse = lElem
                            Exit For
                        End If
                    Next
                    ' A matching inverse formula can exist as a usage of the parent without being
                    ' in the group yet. Here it is found and adopted.
                    If mTempFormulaInverse Is Nothing Then
                        If TypeOf Parent() Is QDbStructure OrElse TypeOf Parent() Is QDbArea Then
                            For Each lElement As QDbElement In Parent.Using
                                If TypeOf lElement Is IQDFormulaInverse Then
                                    Dim lInverseFormulaV2 As IQDFormulaInverse = CType(lElement, IQDFormulaInverse)
                                    If lInverseFormulaV2.InversionReference Is Me Then

                                        ' Only inverse formulas whose parent is either a structure member or cell will be considered. Since cell inverse
                                        ' formulas have the same ID, the comparison between them and the cell's formula fails. In this context only
                                        ' the cell inverse formulas whose inversion reference is the formula of a cell will be considered.

                                        If TypeOf lInverseFormula Is QDbStructureMemberFormula Then
                                            ' Under a reusable structure only virtual UIDs are
                                            ' adopted. Elsewhere a structure member formula needs
                                            ' a non-virtual UID and a grandparent that is neither
                                            ' a sheet nor an area. Cells need only the grandparent
                                            ' condition.
                                            If CType(lInverseFormula, QDbStructureMemberFormula).ParentStructure.Reusable Then
                                                lSaveFalg = QDgGlobal.IsVirtualUid(CType(lInverseFormulaV2, QDbStructureMemberFormula).Uid)
                                                If lSaveFalg AndAlso SysDiag.Debugger.IsAttached AndAlso Not lSaveFalg Then
                                                    SysDiag.Debugger.Break()
                                                End If
                                            Else
                                                lSaveFalg = (Not TypeOf Parent.Parent Is QDbSheet AndAlso Not TypeOf Parent.Parent Is QDbArea AndAlso (Not QDgGlobal.IsVirtualUid(CType(lInverseFormulaV2, QDbStructureMemberFormula).Uid)))
                                            End If
                                        Else
                                            lSaveFalg = (Not TypeOf Parent.Parent Is QDbSheet AndAlso Not TypeOf Parent.Parent Is QDbArea)
                                        End If
                                        If lSaveFalg Then
                                            mTempFormulaInverse = lInverseFormulaV2
                                            lInverseFormula.GroupAdd(mTempFormulaInverse)
                                            mTempFormulaInverse.GroupParent = lInverseFormula
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If

                    End If
                    ' When nothing suitable exists, a new indicator referencing this formula is
                    ' created, so every inversion root leaves EndInit with one.
                    If mTempFormulaInverse Is Nothing Then
                        mTempFormulaInverse = lInverseFormula.CreateInverse
                        mTempFormulaInverse.InversionReference = Me
                        lInverseFormula.GroupAdd(mTempFormulaInverse)
                        mTempFormulaInverse.GroupParent = lInverseFormula
                    End If
                    ' The root flag is cleared so a second EndInit does not add another indicator.
                    ' mTempFormulaInverse is kept for FromTableMaPosit.
                    mTempIsInversionRoot = False
                    lRefreshCorrection = True
                End If
            End If
            If lRefreshCorrection Then
                lRoot = CType(Me, IQDFormulaInverse).Root
                ReshowSelector(lRoot)

                lRoot = Parent(QDeElementType.Query)
                If TypeOf lRoot Is QDbQuery Then
                    With CType(lRoot, QDbQuery)
                        ' Once an inversion root has been loaded, the query's calculation hint is
                        ' switched on.
                        If Not .InputModeCalculationHint.Value Then
                            .InputModeCalculationHint.Value = True
                        End If
                    End With
                End If
            End If
        End If

        MyBase.EndInit()
    End Sub

    ''' <summary>
    ''' Has iElement shown again in the property selector, so the inverse formulas added to it
    ''' during the load appear there. The view manager redisplays it on the UI thread; nothing
    ''' happens while it has no view in the selector.
    ''' </summary>
    Private Sub ReshowSelector(ByVal iElement As QDbElement)
        Dim lView As IQDView = iElement.FindMyView(QDeAreaType.PropertySelector)
        If lView IsNot Nothing Then
            lView.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
        End If
    End Sub

    ''' <summary>
    ''' Places the indicator that EndInit found or created at the stored one-based position. It has
    ''' an effect only after EndInit on an inversion root and for positions above 0. Clearing the
    ''' reference makes repeated calls do nothing.
    ''' </summary>
    Friend Overrides Sub FromTableMaPosit(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)
        Dim lMaPosit As Integer = CInt(isEltProp.MA_POSIT)
        If lMaPosit > 0 AndAlso mTempFormulaInverse IsNot Nothing Then
            Dim lCoord As IQDFormulaInverse = CType(Me, IQDFormulaInverse)
            lCoord(mTempFormulaInverse) = lMaPosit
            mTempFormulaInverse = Nothing
        End If
    End Sub

    ' In case multi-F selection in the formula is used the version is 125
    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get
            ' Math.Max only raises the version, so a higher version required by the base is kept.
            Dim lVersion As Integer = MyBase.VersionToSave
            If QDgCapabilities.IsMultiFAGGR() AndAlso QDpAggregationException.IsMultiFAGGRAllow(AggregationException.Value) Then
                If AggregationReference2.Value <> "" OrElse
                    AggregationReference3.Value <> "" OrElse
                    AggregationReference4.Value <> "" OrElse
                    AggregationReference5.Value <> "" Then
                    lVersion = Math.Max(lVersion, 125)
                End If
                If AggregationExclude.Value Then
                    lVersion = Math.Max(lVersion, 125)
                End If
            End If
            Return lVersion
        End Get
    End Property

End Class

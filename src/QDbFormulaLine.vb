' Models one step of a stepwise formula: an operator applied to up to two operands, where an
' operand may itself be another step, so the steps of one formula form a tree registered in the
' shared QDcFormulaLine collection. FromTable and ToTable move a step between model objects and an
' RSZ_X_CALC row by resolving or writing operand keys and flags. ToFormulaLine builds steps
' top-down from a parse tree and numbers new steps through a shared counter. ToTokenList flattens
' the tree back into display tokens, adding brackets from operator priority. Complexity folds
' operand kinds and aggregations into one rating.
Option Strict On
Imports Syncfusion.Windows.Forms
Imports com.sap.bi.et.common


''' <summary> Formel-Zeile im Bex. </summary>

Friend Class QDbFormulaLine
  Inherits QDbModelBase

  '-------------------------------------------------------------------------
  Sub New(ByVal iStepNumber As String, ByVal iFormulaLines As QDcFormulaLine)
    ' The step number is stored as an integer and also, unchanged, as the collection key.
    ' Registering the line in iFormulaLines here makes it reachable by its step string, which is
    ' how CreateValue resolves HelpLine operands.
    StepNumber = QDgEnum.ToInteger(iStepNumber)
    MyBase.Key = iStepNumber
    FormulaLines = iFormulaLines
    iFormulaLines.Add(Me)
  End Sub

  '-------------------------------------------------------------------------
  Public Sub Clear()
    ' Only the operands are reset; the operator and step number stay as they were.
    Operand1 = Nothing
    Operand2 = Nothing
  End Sub

  Public Property Operand1() As IQDCollectionEntry
  ''' <summary>
  ''' Not stored: it is derived from the runtime type of Operand1 on every read, so replacing the
  ''' operand changes the flag written by ToTable.
  ''' </summary>
  Public ReadOnly Property Operand1Flag() As QDeOperandFlag
    Get
      Return OperandFlag(Operand1)
    End Get
  End Property

  Public Property Operand2() As IQDCollectionEntry
  Public ReadOnly Property Operand2Flag() As QDeOperandFlag
    Get
      Return OperandFlag(Operand2)
    End Get
  End Property

  Private mOperator As QDbFormulaOperator
  Public Property [Operator]() As QDbFormulaOperator
    Get
      ' Lazy default: a line with no operator, including one set to Nothing by ToFormulaLine,
      ' reads as the "=" assignment operator.
      If mOperator Is Nothing Then
        mOperator = QDbFormula.Operators("=")
      End If
      Return mOperator
    End Get
    Set(ByVal Value As QDbFormulaOperator)
      mOperator = Value
    End Set
  End Property

  Private mStepNumber As Integer
  Public Property StepNumber() As Integer
    Get
      Return mStepNumber
    End Get
    Set(ByVal Value As Integer)
      mStepNumber = Value
    End Set
  End Property

  Private mFormulaLines As QDcFormulaLine
  Public Property FormulaLines() As QDcFormulaLine
    Get
      Return mFormulaLines
    End Get
    Set(ByVal Value As QDcFormulaLine)
      mFormulaLines = Value
    End Set
  End Property

  '-------------------------------------------------------------------------
  Friend Sub FromTable(ByVal isCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC, ByVal iElements As QDcElement)
    ' Two operand slots cannot hold operators with more than two parameters. The ErrorBag key
    ' ensures warning 64 is added once per formula, however many rows use such operators.
    [Operator] = CType(QDbFormula.Operators(isCalc.OPERA), QDbFormulaOperator)
    If [Operator].ParamCount > 2 AndAlso Not FormulaLines.Formula.ErrorBag.ContainsKey("OperatorNotSupported") Then
      FormulaLines.Formula.ErrorBag.Add("OperatorNotSupported", [Operator])
      Dim mMessage As New QDbMessage(FormulaLines.Formula, QDeAreaType.FormulaEdit, QDeMessageType.Warning, 64, FormulaLines.Formula.Text.Value, "", "", "")
      FormulaLines.Formula.MessageList.Add(mMessage, False)
    End If
    ' CreateValue already turns an unresolved non-Nil operand into an error token. Operand1 can
    ' therefore only be Nothing here for a Nil flag, and that case is also marked as an error
    ' because a step needs a first operand.
    Operand1 = CreateValue(QDgEnum.ToOperandFlag(isCalc.O1FLG), isCalc.OPER1, iElements)
    If Operand1 Is Nothing Then  'Unresolved Operand1
      Operand1 = New QDbFormulaTokenError(isCalc.OPER1, QDgEnum.ToOperandFlag(isCalc.O1FLG))
    End If

    ' Operand2 stays Nothing for a Nil flag. Complexity, Parse and ToTokenList treat such a line
    ' as unary.
    Operand2 = CreateValue(QDgEnum.ToOperandFlag(isCalc.O2FLG), isCalc.OPER2, iElements)
  End Sub

  '-------------------------------------------------------------------------
  Private Function CreateValue(ByVal iValueFlag As QDeOperandFlag, ByVal iValue As String, ByVal iElements As QDcElement) As IQDCollectionEntry
    ' Resolves one operand of a table row into a model object according to its flag. Known objects
    ' are reused from iElements so several formulas share them. Any non-Nil operand that cannot be
    ' resolved ends as a QDbFormulaTokenError that keeps the raw text and flag.
    Dim eNewValue As IQDCollectionEntry = Nothing

    Select Case iValueFlag
      Case QDeOperandFlag.BaseKeyfigure, QDeOperandFlag.Formula
        'UID (RSUID) of a good operand
        eNewValue = iElements.Item(iValue)    'Use reference to existing object (the formula only acts as a reference)
        'If the value reference has not been found and the value represents a valid UID of an element, load it
        If eNewValue Is Nothing AndAlso iValue.Length = 25 Then
          ' Only keys of exactly 25 characters are tried as a load. The loaded element is added to
          ' iElements, so a later reference to the same key finds it there instead of loading it
          ' again.
          Dim mElement As QDbElement = QDbElement.Load(QDeElementType.Nil, "", iValue, "")   'It cannot be determined what kind of KF it is from here
          If mElement IsNot Nothing Then
            iElements.Add(mElement, True)
            eNewValue = CType(mElement, IQDCollectionEntry)
          End If
        End If

      ' Variables follow the same reuse-then-load pattern. The loaded variable joins the element
      ' collection so later lookups find it there.
      Case QDeOperandFlag.Variable
        'UID (RSUID) of a good operand; First try to find an existing model object with this UID
        eNewValue = iElements.Item(iValue)     'Use reference to existing object (the formula only acts as a reference)
        If eNewValue Is Nothing Then           'If no variable with this Uid exists so far
          'UID (RSUID) found; Load the variable from table
          eNewValue = QDbVariable.GetVariableFromUid(iValue, "0")
          If eNewValue IsNot Nothing Then      'If the variable was found ...
            iElements.Add(CType(eNewValue, QDbVariable), True)  'Add it to the element collection
          End If
        End If

      ' The value is a step number key. If the referenced step is not in the collection when this
      ' row is read, the lookup yields no object and the error token below takes its place.
      Case QDeOperandFlag.HelpLine
        'Step reference
        eNewValue = mFormulaLines(iValue)      'stepnr

      Case QDeOperandFlag.Constant
        'Literal constant
        eNewValue = New QDbValue(iValue)       'literal

      Case QDeOperandFlag.InfoObject
        'Key (IOBJNM) of a good operand
        eNewValue = QDgGlobal.InfoObjects(iValue)

      Case QDeOperandFlag.Nil
        'Do nothing

      Case Else
        ' An unknown flag is logged. Because it is not Nil, the check below still substitutes an
        ' error token.
        com.sap.bi.et.common.appl.Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod() & "- Unknown O1FLG", "")
    End Select

    'Check if value could be created
    If eNewValue Is Nothing AndAlso iValueFlag <> QDeOperandFlag.Nil Then
      'Operand not found -> add error token
      eNewValue = New QDbFormulaTokenError(iValue, iValueFlag)
    End If

    ' Returns Nothing only for a Nil flag.
    Return eNewValue
  End Function

  '-------------------------------------------------------------------------
  Friend Function ToTable(ByVal isCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    ' The step number is written with a width of 3. Flags are recomputed from the operand types
    ' rather than kept from reading, while error tokens return their original text and flag so
    ' unresolved operands round-trip unchanged.
    isCalc.STEPNR = QDgEnum.ToAbap(StepNumber, 3)
    isCalc.OPERA = [Operator].Key

    isCalc.OPER1 = GetValue(Operand1, iToTableInfo)
    isCalc.O1FLG = QDgEnum.ToAbap(Operand1Flag)
    isCalc.OPER2 = GetValue(Operand2, iToTableInfo)
    isCalc.O2FLG = QDgEnum.ToAbap(Operand2Flag)

    ' Always reports success.
    Return True
  End Function

  ''' <summary>
  ''' Elements are written through QDgGlobal.GetValue, which receives the copy info. Error tokens
  ''' write their raw text. Everything else falls back to its key.
  ''' </summary>
  Private Function GetValue(ByVal iValue As IQDCollectionEntry, ByVal iToTableInfo As QDbCopyInfo) As String
    Dim eValue As String = ""
    Select Case True
      Case TypeOf iValue Is QDbElement
        eValue = QDgGlobal.GetValue(CType(iValue, QDbElement), iToTableInfo)
      Case TypeOf iValue Is QDbFormulaTokenError
        eValue = CType(iValue, QDbFormulaTokenError).mValue
      Case Else
        eValue = GetValue(iValue)
    End Select
    Return eValue
  End Function

  Private Function GetValue(ByVal iValue As IQDCollectionEntry) As String
    Dim eValue As String = ""
    ' A missing operand writes an empty string, which pairs with a Nil flag for an absent
    ' Operand2.
    If iValue IsNot Nothing Then
      eValue = iValue.Key
    End If
    Return eValue
  End Function

  '-------------------------------------------------------------------------
  Public Function Complexity(ByRef eAggregation As QDsAggregation) As QDeFormulaComplexity
    ' Rates the step. A unary line takes Operand1's rating, and Assignment survives only for "="
    ' with a QDbInfoObject operand; otherwise it becomes BasicOperands. A binary line is Complex
    ' when either side is Complex, when the (possibly borrowed) left aggregation is None, or when
    ' the two aggregations differ. Only equal aggregations give BasicOperands, and then that
    ' aggregation is reported back.
    Dim eAggregation1, eAggregation2 As QDsAggregation
    eAggregation1 = New QDsAggregation
    eAggregation2 = New QDsAggregation
    Dim eComplexity As QDeFormulaComplexity

    ' Callers receive an empty aggregation unless the binary branch finds matching aggregations.
    eAggregation = QDsAggregation.Empty
    If Operand2 Is Nothing Then
      'NODIM operator
      If [Operator].Key = "NODIM" Then
        ' NODIM is rated as if its operand were the constant 1, so the real operand's kind and
        ' aggregation are ignored.
        eComplexity = OperandComplexity(New QDbValue("1"), eAggregation)
      Else
        eComplexity = OperandComplexity(Operand1, eAggregation)
      End If
      If [Operator].Key <> "="c And eComplexity = QDeFormulaComplexity.Assignment Then eComplexity = QDeFormulaComplexity.BasicOperands
      If eComplexity = QDeFormulaComplexity.Assignment And Not TypeOf Operand1 Is QDbInfoObject Then
        eComplexity = QDeFormulaComplexity.BasicOperands
      End If
    Else
      Dim eComplexity1 As QDeFormulaComplexity = OperandComplexity(Operand1, eAggregation1)
      Dim eComplexity2 As QDeFormulaComplexity = OperandComplexity(Operand2, eAggregation2)
      ' A side without aggregation borrows the other side's, so for example a key figure combined
      ' with a constant is compared against itself rather than forcing Complex.
      If eAggregation1.General = QDeAggregationType.Nil Then
        eAggregation1 = eAggregation2
      ElseIf eAggregation2.General = QDeAggregationType.Nil Then
        eAggregation2 = eAggregation1
      End If

      If eComplexity1 = QDeFormulaComplexity.Complex Or eComplexity2 = QDeFormulaComplexity.Complex _
      Or eAggregation1.General = QDeAggregationType.None Then
        eComplexity = QDeFormulaComplexity.Complex
      ElseIf eAggregation1.Equals(eAggregation2) Then
        eComplexity = QDeFormulaComplexity.BasicOperands
        eAggregation = eAggregation1
      Else
        eComplexity = QDeFormulaComplexity.Complex
      End If
    End If
    Return eComplexity
  End Function

  ''' <summary>
  ''' Checks run from specific to general. An error token is a QDbFormulaToken and so is tested
  ''' first, reporting the flag it was created with. Variables are tested before the generic element
  ''' branch. A reusable element counts as Formula, any other element as BaseKeyfigure, and an
  ''' unknown type is logged and returns the enum's default.
  ''' </summary>
  Public Shared Function OperandFlag(ByVal iOperand As IQDCollectionEntry) As QDeOperandFlag
    Dim eOperandFlag As QDeOperandFlag
    If iOperand Is Nothing Then
      eOperandFlag = QDeOperandFlag.Nil
    ElseIf TypeOf iOperand Is QDbVariable Then
      eOperandFlag = QDeOperandFlag.Variable
    ElseIf TypeOf iOperand Is QDbElement Then
      If CType(iOperand, QDbElement).Reusable Then
        eOperandFlag = QDeOperandFlag.Formula
      Else
        eOperandFlag = QDeOperandFlag.BaseKeyfigure
      End If
    ElseIf TypeOf iOperand Is QDbInfoObject Then
      eOperandFlag = QDeOperandFlag.InfoObject
    ElseIf TypeOf iOperand Is QDbFormulaLine Then
      eOperandFlag = QDeOperandFlag.HelpLine
    ElseIf TypeOf iOperand Is QDbValue Then
      eOperandFlag = QDeOperandFlag.Constant
    ElseIf TypeOf iOperand Is QDbFormulaTokenError Then
      eOperandFlag = CType(iOperand, QDbFormulaTokenError).mValueFlag
    ElseIf TypeOf iOperand Is QDbFormulaToken Then
      eOperandFlag = QDeOperandFlag.Token
    ElseIf TypeOf iOperand Is QDbFormulaOperator Then
      eOperandFlag = QDeOperandFlag.Operator
    Else
      com.sap.bi.et.common.appl.Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod() & "- Unknown operand type in Formula", "")
    End If
    Return eOperandFlag
  End Function

  ''' <summary>
  ''' Key figures report their own aggregation. Variables, nested lines and constants rate as
  ''' Assignment with an empty aggregation. Types not listed return the enum default with an empty
  ''' aggregation.
  ''' </summary>
  Private Function OperandComplexity(ByVal iOperand As IQDCollectionEntry, ByRef eAggregation As QDsAggregation) As QDeFormulaComplexity
    eAggregation = QDsAggregation.Empty
    If iOperand Is Nothing Then
      Return QDeFormulaComplexity.Nil
    End If

    Dim eComplexity As QDeFormulaComplexity
    Select Case True
      Case TypeOf iOperand Is QDbKeyFigure
        eComplexity = QDeFormulaComplexity.Assignment
        Dim lKeyFigure As QDbKeyFigure = CType(iOperand, QDbKeyFigure)
        eAggregation = lKeyFigure.Aggregation

      Case TypeOf iOperand Is QDbVariable Or TypeOf iOperand Is QDbFormulaLine
        eComplexity = QDeFormulaComplexity.Assignment
        eAggregation = QDsAggregation.Empty

      Case TypeOf iOperand Is QDbFormula
        ' The call is made for the aggregation it writes into eAggregation; its returned rating is
        ' replaced by BasicOperands on the next line.
        eComplexity = CType(iOperand, QDbFormula).Complexity(eAggregation)
        eComplexity = QDeFormulaComplexity.BasicOperands

      Case TypeOf iOperand Is QDbValue
        eComplexity = QDeFormulaComplexity.Assignment
        eAggregation = QDsAggregation.Empty
    End Select

    Return eComplexity
  End Function

  '-------------------------------------------------------------------------
  Public Function Parse() As String
    ' Builds fully bracketed text recursively, with each nested step expanded in place. For
    ' example, step 1 = step 2 * C with step 2 = A + B gives "( ( A + B ) * C )". A missing
    ' Operand2 leaves an empty slot before the closing bracket.
    Dim eFormulaLine As String = "( "

    If TypeOf Operand1 Is QDbFormulaLine Then
      eFormulaLine = eFormulaLine & CType(Operand1, QDbFormulaLine).Parse
    ElseIf TypeOf Operand1 Is IQDDebugSupport Then
      eFormulaLine = eFormulaLine & CType(Operand1, IQDDebugSupport)._Debug
    Else
      eFormulaLine = eFormulaLine & GetValue(Operand1)
    End If

    eFormulaLine = eFormulaLine & " " & [Operator].Key & " "

    If TypeOf Operand2 Is QDbFormulaLine Then
      eFormulaLine = eFormulaLine & CType(Operand2, QDbFormulaLine).Parse
    ElseIf TypeOf Operand2 Is IQDDebugSupport Then
      eFormulaLine = eFormulaLine & CType(Operand2, IQDDebugSupport)._Debug
    Else
      eFormulaLine = eFormulaLine & GetValue(Operand2)
    End If

    eFormulaLine = eFormulaLine & " )"

    Return eFormulaLine
  End Function


  Public Function ContainsSelectionReference() As Boolean
    ' Checks only the two direct operands, not nested steps.
    Return TypeOf Operand1 Is QDbSelection Or TypeOf Operand2 Is QDbSelection
  End Function

  Public Function ContainsFixOperator() As Boolean
    ' Compares the operator's Name, whereas other members compare its Key.
    Return [Operator].Name = "FIX"
  End Function

  Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
    Get
      'Formulalines contain no or resolved dependencies
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' True when either direct operand is a selection flagged as a key figure; Operand2 is only
  ''' examined when Operand1 did not already answer True.
  ''' </summary>
  Public ReadOnly Property IsKeyfigure() As Boolean
    Get
      Dim eIsKeyfigure As Boolean
      If TypeOf Operand1 Is QDbSelection Then eIsKeyfigure = CType(Operand1, QDbSelection).IsKeyfigure
      If Not eIsKeyfigure AndAlso TypeOf Operand2 Is QDbSelection Then eIsKeyfigure = CType(Operand2, QDbSelection).IsKeyfigure
      Return eIsKeyfigure
    End Get
  End Property

  ''' <summary>
  ''' Read-only view of the base key, which is the step string passed to the constructor.
  ''' </summary>
  Shadows ReadOnly Property Key() As String
    Get
      Return MyBase.Key
    End Get
  End Property

  '-------------------------------------------------------------------------
  Public Overrides ReadOnly Property _Debug() As String
    Get
      ' Each operand is prefixed by its flag as produced by QDgEnum.ToAbap.
      Return String.Format("FLI: {0}, {4}_{1} {2} {5}_{3}", StepNumber, GetValue(Operand1), [Operator], GetValue(Operand2), QDgEnum.ToAbap(Operand1Flag), QDgEnum.ToAbap(Operand2Flag))
    End Get
  End Property

  Protected Overrides Sub DebugTreeNode(ByVal iParent As QDbProtocolNode)
    ' The node shows only the two operand keys; the operator is left out.
    Dim eNode As New QDbProtocolNode(GetValue(Operand1) & " " & GetValue(Operand2))
    iParent.Nodes.Add(eNode)
  End Sub

  ''' <summary>
  ''' Appends this step's display tokens to eTokenList, each real token followed by an empty token.
  ''' An "=" line emits only Operand1. A function emits its name and "(", then its operands,
  ''' separated by a comma for two parameters, then ")". An infix operator is bracketed when its
  ''' context requires it. For example, a "+" step used under "*" yields ( A + B ) * C if "+" has
  ''' the lower Priority.
  ''' </summary>
  Public Function ToTokenList(ByRef eTokenList As QDcFormulaToken, Optional ByVal iPreviousOperator As QDbFormulaOperator = Nothing, Optional ByVal iIsFirstOperand As Boolean = False) As Boolean
    Dim eResult As Boolean = True

    Dim eIsBracketNeeded As Boolean
    Dim eToken As QDbFormulaToken = Nothing
    Dim eEmpty As QDbFormulaTokenEmpty = Nothing

    If [Operator].Key <> "="c Then

      If [Operator].IsFunction Then
        eToken = New QDbFormulaToken([Operator])
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        eEmpty = New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
        eToken = New QDbFormulaTokenBracketOpen '(
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        eEmpty = New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
      End If

      If iPreviousOperator IsNot Nothing AndAlso Not [Operator].IsFunction Then
        ' Brackets are added when this operator binds weaker than the parent, when it is on the
        ' right of a non-associative parent of equal priority, or when its name appears in the
        ' comparison and logical list. The list starts with a separator, so any match has an index
        ' above zero.
        eIsBracketNeeded = [Operator].Priority < iPreviousOperator.Priority _
            OrElse ([Operator].Priority = iPreviousOperator.Priority _
            AndAlso Not iIsFirstOperand AndAlso Not iPreviousOperator.Associative) _
            OrElse ";==;>=;<=;<>;AND;OR;NOT;XOR".IndexOf([Operator].Name) > 0
      End If
      If eIsBracketNeeded Then
        eToken = New QDbFormulaTokenBracketOpen '(
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        eEmpty = New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
      End If

      If Operand2 IsNot Nothing Then
        ' A False result from the first operand leaves eResult unchanged, since If only ever
        ' substitutes True.
        eResult = If(ToTokenList([Operator], Operand1, True, eTokenList), True, eResult)
      End If

      ' For a function, the name was already emitted before its bracket, so between operands only
      ' a comma is needed. An infix operator goes between its operands.
      If [Operator].IsFunction Then
        If [Operator].ParamCount = 2 Then
          eToken = New QDbFormulaTokenComma
          eToken.Tokens = eTokenList
          eTokenList.Add(eToken)
          eEmpty = New QDbFormulaTokenEmpty
          eEmpty.Tokens = eTokenList
          eTokenList.Add(eEmpty)
        End If
      Else
        eToken = New QDbFormulaToken([Operator])
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        eEmpty = New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
      End If

      ' A unary line emits its operand after the operator, in prefix form. A nested line receives
      ' this operator as its parent and, by default, is treated as a right-hand operand. An error
      ' token is inserted itself rather than wrapped in a new token.
      If Operand2 Is Nothing Then
        If TypeOf Operand1 Is QDbFormulaLine Then
          eResult = CType(Operand1, QDbFormulaLine).ToTokenList(eTokenList, [Operator])
        Else
          If TypeOf Operand1 Is QDbFormulaTokenError Then
            eToken = CType(Operand1, QDbFormulaTokenError)
          Else
            eToken = New QDbFormulaToken(CType(Operand1, IQDDisplayable))
          End If
          eToken.Tokens = eTokenList
          eTokenList.Add(eToken)
          eEmpty = New QDbFormulaTokenEmpty
          eEmpty.Tokens = eTokenList
          eTokenList.Add(eEmpty)
        End If
      ElseIf [Operator].ParamCount = 2 Then
        ' Operand2 is emitted only for two-parameter operators; with any other ParamCount it does
        ' not appear in the token list.
        eResult = ToTokenList([Operator], Operand2, False, eTokenList)
      End If

      If eIsBracketNeeded OrElse [Operator].IsFunction Then
        eToken = New QDbFormulaTokenBracketClose ')
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        eEmpty = New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
      End If

    Else
      ' The nested line receives no parent operator, so it never brackets itself at the top of an
      ' assignment.
      If TypeOf Operand1 Is QDbFormulaLine Then
        eResult = CType(Operand1, QDbFormulaLine).ToTokenList(eTokenList, Nothing)
      Else
        eToken = New QDbFormulaToken(CType(Operand1, IQDDisplayable))
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        eEmpty = New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
      End If
    End If
    Return eResult
  End Function

  ''' <summary>
  ''' Emits a single operand. Nested lines recurse with this operator as their parent. A constant is
  ''' split into one token per character, with "." becoming a decimal separator token. For example,
  ''' "12.5" gives the tokens 1, 2, separator, 5, followed by a single empty token. Only the
  ''' recursive path can return anything but True.
  ''' </summary>
  Private Function ToTokenList(ByVal iOperator As QDbFormulaOperator, ByVal iOperand As IQDCollectionEntry, ByVal iIsFirstOperand As Boolean, ByRef eTokenList As QDcFormulaToken) As Boolean
    If TypeOf iOperand Is QDbFormulaLine Then
      Return CType(iOperand, QDbFormulaLine).ToTokenList(eTokenList, iOperator, iIsFirstOperand)
    Else
      Dim eOperand As IQDDisplayable = CType(iOperand, IQDDisplayable)
      Dim eToken As QDbFormulaToken
      If TypeOf iOperand Is QDbValue Then
        Dim eEmpty As New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        Dim eValueToken As IQDNamedObject
        Dim lValueChars() As Char = eOperand.Text.ToCharArray
        For Each lChar As Char In lValueChars
          If lChar = "."c Then
            eToken = New QDbFormulaTokenDecimalSeparator
            eToken.Tokens = eTokenList
            eTokenList.Add(eToken)
          Else
            eValueToken = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, lChar.ToString, CType(QDmMetaBase.MetaFormula, QDbCharacteristic))
            eToken = New QDbFormulaToken(CType(eValueToken, IQDDisplayable))
            eToken.Tokens = eTokenList
            eTokenList.Add(eToken)
          End If
        Next
        eTokenList.Add(eEmpty)
      Else
        If TypeOf eOperand Is QDbFormulaTokenError Then
          eToken = CType(eOperand, QDbFormulaToken)
        Else
          eToken = New QDbFormulaToken(eOperand)
        End If
        eToken.Tokens = eTokenList
        eTokenList.Add(eToken)
        Dim eEmpty As New QDbFormulaTokenEmpty
        eEmpty.Tokens = eTokenList
        eTokenList.Add(eEmpty)
      End If
    End If
    Return True
  End Function

  '-------------------------------------------------------------------------
  Public Function ToFormulaLine(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL) As Boolean
    ' The counter starts at 1, so the first step created below this line gets the number "002".
    Return ToFormulaLine(iSymbol, 1)
  End Function
  Private Function ToFormulaLine(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL, ByRef eStepCount As Integer, Optional ByVal iOperator As com.sap.bi.et.BExCommon.FormulaParser.TOKEN = Nothing) As Boolean
    Dim eOperator As com.sap.bi.et.BExCommon.FormulaParser.TOKEN = iOperator

    ' A bracketed formula is unwrapped and keeps the inherited operator. A function call makes the
    ' function token the operator of the formula inside its brackets, which is kids(2). Otherwise
    ' an inherited operator takes precedence over one found among the kids.
    If iSymbol.kids.Count > 1 AndAlso TypeOf iSymbol.kids(0) Is com.sap.bi.et.QueryDesigner.FormulaParser.OPENING_BRACKET Then
      '    |-> '(' FORMULA ')'
      Return ToFormulaLine(CType(iSymbol.kids(1), com.sap.bi.et.BExCommon.FormulaParser.SYMBOL), eStepCount, eOperator)
    ElseIf iSymbol.kids.Count > 2 AndAlso TypeOf iSymbol.kids(0) Is com.sap.bi.et.QueryDesigner.FormulaParser.FUNCTION Then
      '    |-> FUNCTION '(' FORMULA ')'
      eOperator = CType(iSymbol.kids(0), com.sap.bi.et.BExCommon.FormulaParser.TOKEN)
      Return ToFormulaLine(CType(iSymbol.kids(2), com.sap.bi.et.BExCommon.FormulaParser.SYMBOL), eStepCount, eOperator)
    Else
      If iOperator IsNot Nothing Then eOperator = iOperator Else eOperator = GetOperator(iSymbol)
      Dim eOperand1 As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL = GetOperand(iSymbol, 1)
      Dim eOperand2 As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL = GetOperand(iSymbol, 2)
      Return ToFormulaLine(eStepCount, eOperator, eOperand1, eOperand2)
    End If
  End Function

  '-------------------------------------------------------------------------
  Private Function ToFormulaLine(ByRef eStepCount As Integer, ByVal iOperator As com.sap.bi.et.BExCommon.FormulaParser.TOKEN, ByVal iOperand1 As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL, ByVal iOperand2 As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL) As Boolean
    ' A missing operator is stored as Nothing, which the getter then reads as "=".
    If iOperator Is Nothing Then
      [Operator] = Nothing
    Else
      [Operator] = CType(QDbFormula.Operators(iOperator.TokenSource.Name), QDbFormulaOperator)
    End If

    ' A plain operand is resolved directly; anything else becomes a new step. The counter is ByRef
    ' and incremented before each step is created, so numbering runs depth-first. For example,
    ' (A+B)*(C-D) at step 001 gives 002 for A+B and 003 for C-D, and any steps nested in A+B would
    ' take 003 onward before C-D.
    If iOperand1 Is Nothing Then
      Operand1 = Nothing
    ElseIf IsOperand(iOperand1) Then
      Operand1 = ResolveOperandModelObject(iOperand1)
    Else
      eStepCount += 1
      Dim eFormulaLine As New QDbFormulaLine(eStepCount.ToString("d3"), FormulaLines)
      Operand1 = eFormulaLine
      eFormulaLine.ToFormulaLine(iOperand1, eStepCount)
    End If

    If iOperand2 Is Nothing Then
      Operand2 = Nothing
    ElseIf IsOperand(iOperand2) Then
      Operand2 = ResolveOperandModelObject(iOperand2)
    Else
      eStepCount += 1
      Dim eFormulaLine As New QDbFormulaLine(eStepCount.ToString("d3"), FormulaLines)
      Operand2 = eFormulaLine
      eFormulaLine.ToFormulaLine(iOperand2, eStepCount)
    End If

    Return True
  End Function

  '-------------------------------------------------------------------------
  Private Function IsOperand(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL) As Boolean
    ' True for an OPERAND, or for a FORMULA wrapping exactly one OPERAND.
    Dim eIsOperand As Boolean = False
    If TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERAND Then
      eIsOperand = True
    ElseIf TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.FORMULA Then
      If iSymbol.kids.Count = 1 Then
        If TypeOf iSymbol.kids(0) Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERAND Then
          eIsOperand = True
        End If
      End If
    End If
    Return eIsOperand
  End Function

  '-------------------------------------------------------------------------
  Private Function GetOperand(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL, ByVal iOperandNumber As Integer) As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL
    ' Non-operator kids are taken in order: the first becomes operand 1, and each later one
    ' overwrites operand 2, so with more than two the last wins. A prefix form such as "- X" gives
    ' X as operand 1 and Nothing as operand 2. Numbers other than 1 and 2 return Nothing.
    Dim eOperand As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL = Nothing
    Dim eOperand1 As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL = Nothing
    Dim eOperand2 As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL = Nothing

    Dim eSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL
    For Each eSymbol In iSymbol.kids
      If Not IsOperator(eSymbol) Then
        If eOperand1 Is Nothing Then
          eOperand1 = eSymbol
        Else
          eOperand2 = eSymbol
        End If
      End If
    Next eSymbol

    Select Case iOperandNumber
      Case 1
        eOperand = eOperand1
      Case 2
        eOperand = eOperand2
    End Select
    Return eOperand
  End Function

  '-------------------------------------------------------------------------
  Private Function IsOperator(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL) As Boolean
    Dim eIsOperator As Boolean = False
    If TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERATOR_PRIO_1 Then
      eIsOperator = True
    ElseIf TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERATOR_PRIO_2 Then
      eIsOperator = True
    ElseIf TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERATOR_PRIO_3 Then
      eIsOperator = True
    ElseIf TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERATOR_PRIO_4 Then
      eIsOperator = True
    ElseIf TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERATOR_UNARY Then
      eIsOperator = True
    End If
    Return eIsOperator
  End Function

  '-------------------------------------------------------------------------
  Private Function GetOperator(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL) As com.sap.bi.et.BExCommon.FormulaParser.TOKEN
    ' Returns the first kid from any of the five operator classes, or Nothing when there is none.
    Dim eOperator As com.sap.bi.et.BExCommon.FormulaParser.TOKEN = Nothing

    Dim eSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL
    For Each eSymbol In iSymbol.kids
      If IsOperator(eSymbol) Then
        eOperator = CType(eSymbol, com.sap.bi.et.BExCommon.FormulaParser.TOKEN)
        Exit For
      End If
    Next eSymbol

    Return eOperator
  End Function

  '-------------------------------------------------------------------------
  Private Function ResolveOperandModelObject(ByVal iSymbol As com.sap.bi.et.BExCommon.FormulaParser.SYMBOL) As IQDCollectionEntry
    ' Only an OPERAND, or a FORMULA with a single kid, is resolved; any other shape returns
    ' Nothing. A token without a model object becomes a constant built from its raw text, and
    ' otherwise the token's model object is reused.
    Dim eToken As com.sap.bi.et.BExCommon.FormulaParser.TOKEN = Nothing
    Dim eOperandToken As QDbFormulaToken
    Dim eOperandModelObject As IQDDisplayable = Nothing

    If TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.OPERAND Then
      '    OPERAND
      eToken = CType(iSymbol, com.sap.bi.et.BExCommon.FormulaParser.TOKEN)
    ElseIf TypeOf iSymbol Is com.sap.bi.et.QueryDesigner.FormulaParser.FORMULA Then
      If iSymbol.kids.Count = 1 Then
        '        FORMULA OPERAND
        eToken = CType(iSymbol.kids(0), com.sap.bi.et.BExCommon.FormulaParser.TOKEN)
      End If
    End If

    If eToken IsNot Nothing AndAlso TypeOf eToken.TokenSource Is QDbFormulaToken Then
      eOperandToken = CType(eToken.TokenSource, QDbFormulaToken)
      If eOperandToken.ModelObject Is Nothing Then
        eOperandModelObject = New QDbValue(eToken.yytext)
      Else
        eOperandModelObject = eOperandToken.ModelObject
      End If
    End If

    Return CType(eOperandModelObject, IQDCollectionEntry)
  End Function

  '-------------------------------------------------------------------------
  Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As Type = Nothing)
    ' Each operand that passes the type check for iType is added on its own, so both may be added.
    ' Nested steps are not descended into.
    If QDgGlobal.TypeChecks.IsType(Operand1, iType, True) Then
      cElements.Add(CType(Operand1, QDbElement), True)
    End If

    If QDgGlobal.TypeChecks.IsType(Operand2, iType, True) Then
      cElements.Add(CType(Operand2, QDbElement), True)
    End If
  End Sub
End Class

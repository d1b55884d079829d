Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Formulas (jobs of the formula editor): the editor's tokens are parsed by the program's grammar
' (src/FormulaParser.vb) on the parser runtime stand-in, and QDbFormula turns the syntax tree into
' formula lines.
Public Class FormulaParserTests

  ''' <summary>
  ''' Appends a token and its empty slot, as the editor lays them out.
  ''' </summary>
  Private Shared Sub Append(ByVal iFormula As QDbFormula, ByVal iToken As QDbFormulaToken)
    ' Both the token and its trailing empty slot get the formula's token collection as their
    ' back-reference before they are added, so every real token is followed by exactly one empty
    ' slot: n texts give 2n entries.
    iToken.Tokens = iFormula.Tokens
    iFormula.Tokens.Add(iToken)
    Dim lEmpty As New QDbFormulaTokenEmpty
    lEmpty.Tokens = iFormula.Tokens
    iFormula.Tokens.Add(lEmpty)
  End Sub

  ''' <summary>
  ''' Turns one text into a token: each bracket has its own token type, the three signs are looked
  ''' up by name in QDbFormula.Operators, and any other text, such as "2", becomes a value operand.
  ''' </summary>
  Private Shared Sub Append(ByVal iFormula As QDbFormula, ByVal iText As String)
    Select Case iText
      Case "("
        Append(iFormula, New QDbFormulaTokenBracketOpen)
      Case ")"
        Append(iFormula, New QDbFormulaTokenBracketClose)
      Case "+", "-", "*"
        ' A "-" is the same operator token whether it subtracts or negates; only its position
        ' decides, as with "* - 4" below.
        Append(iFormula, New QDbFormulaToken(QDbFormula.Operators(iText)))
      Case Else
        Append(iFormula, New QDbFormulaToken(New QDbValue(iText)))
    End Select
  End Sub

  ''' <summary>
  ''' Reads the operand's value text through QDgGlobal.GetValue; the cast fails on an operand that
  ''' is no IQDNamedObject, so it is applied only to value operands.
  ''' </summary>
  Private Shared Function Key(ByVal iOperand As IQDCollectionEntry) As String
    Return QDgGlobal.GetValue(CType(iOperand, IQDNamedObject))
  End Function

  <Fact>
  Public Sub BracketsFunctionUnaryMinusAndPrioritiesBecomeFormulaLines()
    Designer.LogonToCopy()
    Dim lFunction As QDbFormulaOperator = Nothing
    ' Takes the first one-parameter function in QDbFormula.Operators; which one that is depends on
    ' the table's order, so the test refers to it only through lFunction.
    For Each lOperator As QDbFormulaOperator In QDbFormula.Operators
      If lOperator.IsFunction AndAlso lOperator.ParamCount = 1 Then
        lFunction = lOperator
        Exit For
      End If
    Next
    Assert.NotNull(lFunction)

    ' ( 2 + 3 ) * - 4 - F ( 5 )
    Dim lFormula As New QDbCalculatedKeyfigure()
    For Each lText As String In {"(", "2", "+", "3", ")", "*", "-", "4", "-"}
      Append(lFormula, lText)
    Next
    ' The function goes in as its own token, because the text overload would turn its name into a
    ' value.
    Append(lFormula, New QDbFormulaToken(lFunction))
    For Each lText As String In {"(", "5", ")"}
      Append(lFormula, lText)
    Next

    ' The top-level "-" binds last, so it becomes the first line "001", and the lines it uses are
    ' numbered after it, depth first.
    Assert.True(lFormula.TokensToFormulaLines())
    Assert.True(lFormula.IsCorrect)
    Dim lLines As QDcFormulaLine = lFormula.FormulaLines
    Assert.Equal(5, lLines.Count)
    ' 001 = 002 - 005, 002 = 003 * 004, 003 = 2 + 3, 004 = -4, 005 = F(5)
    Assert.Equal("-", lLines.Item("001").Operator.Name)
    Assert.Same(lLines.Item("002"), lLines.Item("001").Operand1)
    Assert.Same(lLines.Item("005"), lLines.Item("001").Operand2)
    Assert.Equal("*", lLines.Item("002").Operator.Name)
    Assert.Same(lLines.Item("003"), lLines.Item("002").Operand1)
    Assert.Same(lLines.Item("004"), lLines.Item("002").Operand2)
    Assert.Equal("+", lLines.Item("003").Operator.Name)
    Assert.Equal("2", Key(lLines.Item("003").Operand1))
    Assert.Equal("3", Key(lLines.Item("003").Operand2))
    Assert.Equal("-", lLines.Item("004").Operator.Name)
    Assert.Equal("4", Key(lLines.Item("004").Operand1))
    ' The unary minus gives a line with one operand, its second left Nothing.
    Assert.Null(lLines.Item("004").Operand2)
    Assert.Same(lFunction, lLines.Item("005").Operator)
    Assert.Equal("5", Key(lLines.Item("005").Operand1))
    Assert.Null(lLines.Item("005").Operand2)
  End Sub

  <Fact>
  Public Sub AnUnbalancedBracketIsASyntaxError()
    Designer.LogonToCopy()
    Dim lFormula As New QDbCalculatedKeyfigure()
    For Each lText As String In {"(", "2", "+", "3", "*", "4"}
      Append(lFormula, lText)
    Next

    ' The missing ")" makes the parse fail: the call returns False, IsCorrect is False and no
    ' lines are kept.
    Assert.False(lFormula.TokensToFormulaLines())
    Assert.False(lFormula.IsCorrect)
    Assert.Equal(0, lFormula.FormulaLines.Count)
  End Sub
End Class

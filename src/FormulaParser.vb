' The grammar of a formula, on the parser runtime of com.sap.bi.et.BExCommon.FormulaParser.
' QDbFormula.ToParseTokens makes one token of this namespace per editor token; syntax parses
' them into FORMULA symbols that QDbFormulaLine.ToFormulaLine walks:
'   FORMULA   -> FORMULA OPERATOR_PRIO_n FORMULA   (n = 1 binds weakest, 4 strongest; left to right)
'              | OPERATOR_UNARY FORMULA | OPERAND
'              | OPENING_BRACKET FORMULA CLOSING_BRACKET
'              | FUNCTION OPENING_BRACKET ARGUMENTS CLOSING_BRACKET
'   ARGUMENTS -> FORMULA (COMMA FORMULA)*
Namespace FormulaParser

    Friend Class tokens
        Inherits BExCommon.FormulaParser.Lexer
    End Class

    Friend Class OPERAND
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class [FUNCTION]
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class OPENING_BRACKET
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class CLOSING_BRACKET
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class COMMA
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class OPERATOR_UNARY
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class OPERATOR_PRIO_1
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class OPERATOR_PRIO_2
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class OPERATOR_PRIO_3
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    Friend Class OPERATOR_PRIO_4
        Inherits BExCommon.FormulaParser.TOKEN
        Public Sub New(ByVal iLexer As BExCommon.FormulaParser.Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    ''' <summary>
    ''' An operand, an operation, a bracket or a function call.
    ''' </summary>
    Friend Class FORMULA
        Inherits BExCommon.FormulaParser.SYMBOL
    End Class

    ''' <summary>
    ''' The arguments of a function, separated by commas.
    ''' </summary>
    Friend Class ARGUMENTS
        Inherits BExCommon.FormulaParser.SYMBOL
    End Class

    ''' <summary>
    ''' Parses a formula by descent over the four priorities. A priority level reads the next
    ''' level's formulas joined by its operators and reduces each pair at once, so 1 - 2 - 3 is
    ''' (1 - 2) - 3.
    ''' </summary>
    Friend Class syntax
        Inherits BExCommon.FormulaParser.Parser

        Protected Overrides Sub ParseInput()
            ParseFormula(1)
        End Sub

        Private Sub ParseFormula(ByVal iPriority As Integer)
            If iPriority > 4 Then
                ParseOperand()
                Exit Sub
            End If
            ParseFormula(iPriority + 1)
            Do While IsOperator(Current, iPriority)
                Shift()
                ParseFormula(iPriority + 1)
                Reduce(New FORMULA, 3)
            Loop
        End Sub

        Private Shared Function IsOperator(ByVal iToken As BExCommon.FormulaParser.TOKEN, ByVal iPriority As Integer) As Boolean
            Select Case iPriority
                Case 1
                    Return TypeOf iToken Is OPERATOR_PRIO_1
                Case 2
                    Return TypeOf iToken Is OPERATOR_PRIO_2
                Case 3
                    Return TypeOf iToken Is OPERATOR_PRIO_3
                Case Else
                    Return TypeOf iToken Is OPERATOR_PRIO_4
            End Select
        End Function

        ''' <summary>
        ''' An operand, a unary operator with its operand, a bracket or a function call.
        ''' </summary>
        Private Sub ParseOperand()
            If TypeOf Current Is OPERAND Then
                Shift()
                Reduce(New FORMULA, 1)
            ElseIf TypeOf Current Is OPERATOR_UNARY Then
                Shift()
                ParseOperand()
                Reduce(New FORMULA, 2)
            ElseIf TypeOf Current Is OPENING_BRACKET Then
                Shift()
                ParseFormula(1)
                Expect(GetType(CLOSING_BRACKET))
                Reduce(New FORMULA, 3)
            ElseIf TypeOf Current Is [FUNCTION] Then
                Shift()
                Expect(GetType(OPENING_BRACKET))
                ParseArguments()
                Expect(GetType(CLOSING_BRACKET))
                Reduce(New FORMULA, 4)
            Else
                Fail()
            End If
        End Sub

        Private Sub ParseArguments()
            Dim lCount As Integer = 1
            ParseFormula(1)
            Do While TypeOf Current Is COMMA
                Shift()
                ParseFormula(1)
                lCount += 2
            Loop
            Reduce(New ARGUMENTS, lCount)
        End Sub

        Private Sub Expect(ByVal iType As Type)
            If Current.GetType Is iType Then
                Shift()
            Else
                Fail()
            End If
        End Sub
    End Class

End Namespace

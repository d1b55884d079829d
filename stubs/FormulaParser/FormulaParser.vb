' Stands in for the maker's formula parser runtime (namespace com.sap.bi.et.BExCommon.FormulaParser):
' the symbols and tokens of a syntax tree, the error symbol and a parser base on which a grammar
' (the program's com.sap.bi.et.QueryDesigner.FormulaParser.syntax) is written. Written from the
' callers QDbFormula, QDbFormulaLine, QDbFormulaToken and QDiEditControl.
Namespace com.sap.bi.et.BExCommon.FormulaParser

    ''' <summary>
    ''' The kind of a formula token as the editor sees it; the parser tokens of the grammar have
    ''' the same names. An empty editor slot is the token whose kind can't be told
    ''' (UNIDENTIFIABLE = EMPTY): QDbFormulaToken.CanBeUnary looks past it to the token before.
    ''' </summary>
    Public Enum QDeTokenType
        EMPTY = 0
        UNIDENTIFIABLE = 0
        OPERAND = 1
        [FUNCTION] = 2
        OPENING_BRACKET = 3
        CLOSING_BRACKET = 4
        COMMA = 5
        OPERATOR_UNARY = 6
        OPERATOR_PRIO_1 = 7
        OPERATOR_PRIO_2 = 8
        OPERATOR_PRIO_3 = 9
        OPERATOR_PRIO_4 = 10
        [ERROR] = 11
    End Enum

    ''' <summary>
    ''' The editor token that a parser token stands for.
    ''' </summary>
    Public Interface ITokenSource
        ReadOnly Property Name() As String
        ReadOnly Property Text() As String
        Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
    End Interface

    ''' <summary>
    ''' A node of the syntax tree. Its kids are in reading order; Top is the last one.
    ''' </summary>
    Public Class SYMBOL
        Public ReadOnly kids As New SymbolList
    End Class

    Public Class SymbolList
        Inherits System.Collections.Generic.List(Of SYMBOL)

        ''' <summary>
        ''' The last kid, Nothing when there is none.
        ''' </summary>
        Public ReadOnly Property Top() As SYMBOL
            Get
                If Count = 0 Then Return Nothing
                Return Item(Count - 1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A leaf of the syntax tree, made by the grammar's lexer. yytext is the token's text and
    ''' TokenSource the editor token it stands for.
    ''' </summary>
    Public Class TOKEN
        Inherits SYMBOL

        Public yytext As String = ""
        Public TokenSource As ITokenSource

        Public Sub New(ByVal iLexer As Lexer)
        End Sub
    End Class

    ''' <summary>
    ''' The end of the input; the parser reads it after the last token.
    ''' </summary>
    Public Class EOF
        Inherits TOKEN

        Public Sub New(ByVal iLexer As Lexer)
            MyBase.New(iLexer)
        End Sub
    End Class

    ''' <summary>
    ''' What Parse returns for input that does not fit the grammar; sym is the token where the
    ''' input stopped fitting (an EOF when the input ended too early).
    ''' </summary>
    Public Class [error]
        Inherits SYMBOL

        Public ReadOnly sym As SYMBOL

        Public Sub New(ByVal iSym As SYMBOL)
            sym = iSym
        End Sub
    End Class

    ''' <summary>
    ''' The token factory of a grammar: every token is made for one.
    ''' </summary>
    Public Class Lexer
    End Class

    ''' <summary>
    ''' One entry of the parser stack: a token read or a symbol reduced.
    ''' </summary>
    Public Class ParseStackEntry
        Public ReadOnly m_value As SYMBOL

        Public Sub New(ByVal iValue As SYMBOL)
            m_value = iValue
        End Sub
    End Class

    ''' <summary>
    ''' A shift-reduce parser over a list of tokens. A grammar overrides ParseInput and builds the
    ''' tree with Shift (read the current token onto the stack) and Reduce (replace the top
    ''' entries by a symbol holding them as kids); Fail stops at the current token. After a
    ''' failure the stack is left as it was, so GetTopOfStack shows what was read last.
    ''' </summary>
    Public MustInherit Class Parser
        Private mStack As New System.Collections.Generic.List(Of ParseStackEntry)
        Private mTokens As ArrayList
        Private mPosition As Integer
        Private mEOF As EOF

        Private Class SyntaxError
            Inherits Exception
            Public ReadOnly Symbol As SYMBOL
            Public Sub New(ByVal iSymbol As SYMBOL)
                Symbol = iSymbol
            End Sub
        End Class

        ''' <summary>
        ''' Parses the tokens (TOKEN objects in reading order) into the root symbol, or returns an
        ''' error symbol naming the token where the input stopped fitting.
        ''' </summary>
        Public Function Parse(ByVal iTokens As ArrayList) As SYMBOL
            mStack.Clear()
            mTokens = iTokens
            mPosition = 0
            mEOF = New EOF(Nothing)
            Try
                ParseInput()
                If Not TypeOf Current Is EOF Then Fail()
                Return mStack(mStack.Count - 1).m_value
            Catch ex As SyntaxError
                Return New [error](ex.Symbol)
            End Try
        End Function

        Public Function GetTopOfStack() As ParseStackEntry
            If mStack.Count = 0 Then Return Nothing
            Return mStack(mStack.Count - 1)
        End Function

        ''' <summary>
        ''' Reads the whole input, leaving the root symbol on top of the stack.
        ''' </summary>
        Protected MustOverride Sub ParseInput()

        ''' <summary>
        ''' The next unread token, EOF after the last.
        ''' </summary>
        Protected ReadOnly Property Current() As TOKEN
            Get
                If mTokens Is Nothing OrElse mPosition >= mTokens.Count Then Return mEOF
                Return CType(mTokens(mPosition), TOKEN)
            End Get
        End Property

        Protected Sub Shift()
            mStack.Add(New ParseStackEntry(Current))
            mPosition += 1
        End Sub

        ''' <summary>
        ''' Moves the top iCount entries, in order, into the kids of iSymbol and pushes it.
        ''' </summary>
        Protected Sub Reduce(ByVal iSymbol As SYMBOL, ByVal iCount As Integer)
            Dim lFirst As Integer = mStack.Count - iCount
            For i As Integer = lFirst To mStack.Count - 1
                iSymbol.kids.Add(mStack(i).m_value)
            Next
            mStack.RemoveRange(lFirst, iCount)
            mStack.Add(New ParseStackEntry(iSymbol))
        End Sub

        Protected Sub Fail()
            Throw New SyntaxError(Current)
        End Sub
    End Class

End Namespace

' Represents one formula token by wrapping a model object such as an element, key figure,
' variable, constant value, operator, or a bracket, comma or separator token. From that object it
' derives the token's name, display text, parser token type and character span. FromTable turns a
' stored operand and its flag from the calc row into a token, and ToTable writes a token's value
' and flag back into the row. MeltTokens collapses runs of value and decimal separator tokens into
' single constant tokens. The Tokens collection is the list the token sits in: CanBeUnary reads
' the predecessor from it to decide whether a plus or minus is unary, and CommandAllowed uses its
' parent element's access level.
Imports com.sap.bi.et.BExCommon.FormulaParser

''' <summary>
''' The parser reads Name, Text and TokenType through ITokenSource. Special tokens such as error,
''' bracket, comma, empty and decimal separator are subclasses created through the protected name
''' constructor.
''' </summary>
Friend Class QDbFormulaToken
    Inherits QDbModelBase
    Implements ITokenSource


    Public Sub New(ByVal iModelObject As IQDDisplayable)
        MyBase.New()
        Me.ModelObject = iModelObject
    End Sub

    Protected Sub New(ByVal iName As String)
        MyBase.New()
        mName = iName
    End Sub

    Protected mName As String

    ''' <summary>
    ''' A "token" may be displayed using "Text" schema, "Name" schema 
    ''' or "name and text" schema.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            If mTechnicalNamePresentation <> Value Then
                mTechnicalNamePresentation = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Element and key figure texts are built from this setting, and it starts out as the text-only
    ''' presentation.
    ''' </summary>
    Private mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Text


    Public Property EmptyToken() As QDbFormulaTokenEmpty

    Public Property Deletable() As Boolean
        Get
            Return mDeletable
        End Get
        Set(ByVal Value As Boolean)
            mDeletable = Value
        End Set
    End Property
    Private mDeletable As Boolean = True

    ''' <summary>
    ''' Error tokens must be tested before the general token case because they are QDbFormulaToken
    ''' subclasses. Variables are wrapped as &amp;NAME&amp;, and any unmatched object falls back to
    ''' its Key.
    ''' </summary>
    Public Overridable ReadOnly Property Name() As String Implements ITokenSource.Name
        Get
            If ModelObject Is Nothing Then
                Name = mName
            ElseIf TypeOf ModelObject Is QDbFormulaTokenError Then
                Name = CType(ModelObject, QDbFormulaTokenError).Name
            ElseIf TypeOf ModelObject Is QDbFormulaToken Then
                Name = mName
            ElseIf TypeOf ModelObject Is QDbVariable Then
                Name = "&" + CType(ModelObject, QDbVariable).Name.Value + "&"
            ElseIf TypeOf ModelObject Is IQDNamedObject Then
                Name = CType(ModelObject, IQDNamedObject).Name
            ElseIf TypeOf ModelObject Is QDbFormulaOperator Then
                Name = CType(ModelObject, QDbFormulaOperator).Name
            Else
                Name = ModelObject.Key
            End If

        End Get
    End Property

    ''' <summary>
    ''' Elements, structure members and key figures get their display text wrapped in single quotes,
    ''' while operators show their symbol name. Any other object shows its Key.
    ''' </summary>
    Public Overridable ReadOnly Property Text() As String Implements ITokenSource.Text
        Get
            Dim vTemp As IQDDisplayable = ModelObject
            Dim vElement As QDbElement = Nothing

            Dim vSM As QDbStructureMemberSelection = Nothing
            Dim vKF As QDbKeyFigure = Nothing
            Dim vRKF As QDbRestrictedKeyfigure = Nothing
            Dim vCKF As QDbCalculatedKeyfigure = Nothing

            Text = ""
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If vTemp Is Nothing Then
                Text = mName
            ElseIf TypeOf vTemp Is QDbFormulaTokenError Then
                Text = CType(vTemp, QDbFormulaTokenError).Text
            ElseIf TypeOf vTemp Is QDbFormulaToken Then
                Text = CType(vTemp, QDbFormulaToken).mName

            ElseIf TypeOf vTemp Is QDbStructureMemberSelection Then
                vSM = CType(vTemp, QDbStructureMemberSelection)

                ' For key figure selections the technical name is passed only when the selection
                ' has exactly one line. With more lines an empty name is passed, so the display
                ' rests on the selection text. A key figure of none of the three handled types
                ' leaves Text empty.
                If vSM.IsKeyfigure Then

                    If TypeOf vSM.Keyfigure Is QDbKeyFigure Then
                        vKF = CType(vSM.Keyfigure, QDbKeyFigure)
                        Text = "'" & QDgGlobal.GetDisplayText(CStr(IIf(vSM.SelectionLinesSpace.Count = 1, vKF.Name.Value, "")), CType(vSM, QDbSelection).Text.ValueResolvedPlain, mTechnicalNamePresentation) & "'"
                    ElseIf TypeOf vSM.Keyfigure Is QDbRestrictedKeyfigure Then
                        vRKF = CType(vSM.Keyfigure, QDbRestrictedKeyfigure)
                        Text = "'" & QDgGlobal.GetDisplayText(CStr(IIf(vSM.SelectionLinesSpace.Count = 1, vRKF.Name.Value, "")), CType(vSM, QDbSelection).Text.ValueResolvedPlain, mTechnicalNamePresentation) & "'"
                    ElseIf TypeOf vSM.Keyfigure Is QDbCalculatedKeyfigure Then
                        vCKF = CType(vSM.Keyfigure, QDbCalculatedKeyfigure)
                        Text = "'" & QDgGlobal.GetDisplayText(CStr(IIf(vSM.SelectionLinesSpace.Count = 1, vCKF.Name.Value, "")), CType(vSM, QDbSelection).Text.ValueResolvedPlain, mTechnicalNamePresentation) & "'"
                    End If
                Else
                    ' A non key figure structure member is treated as a plain element, so this
                    ' cast requires the selection to also be a QDbElement. The branch is tested
                    ' before the general QDbElement branch so that key figure selections get the
                    ' handling above.
                    vElement = CType(vTemp, QDbElement)
                    Text = "'" & QDgGlobal.GetDisplayText(CStr(vElement.Name.Value), CType(vElement, QDbElement).Text.ValueResolvedPlain, mTechnicalNamePresentation) & "'"

                    ' If the display is still empty after the fallback, the later replacements
                    ' below remove the leftover empty brackets.
                    If Text = "'[]'" Then
                        'für den unwahrscheinlichen Fall, daß Name of Display Text leer sein sollte ...
                        Text = "'" & QDgGlobal.GetDisplayText(vElement.Name.Value, vElement.Text.ValueResolvedPlain, QDeTechnicalNamePresentation.Text) & "'"
                    End If
                End If
            ElseIf TypeOf vTemp Is QDbElement Then
                vElement = CType(vTemp, QDbElement)

                Text = "'" & QDgGlobal.GetDisplayText(CStr(vElement.Name.Value), CType(vElement, QDbElement).Text.ValueResolvedPlain, mTechnicalNamePresentation) & "'"

                If Text = "'[]'" Then
                    'für den unwahrscheinlichen Fall, daß Name of Display Text leer sein sollte ...
                    Text = "'" & QDgGlobal.GetDisplayText(vElement.Name.Value, vElement.Text.ValueResolvedPlain, QDeTechnicalNamePresentation.Text) & "'"
                End If
            ElseIf TypeOf vTemp Is QDbFormulaOperator Then
                Text = CType(vTemp, QDbFormulaOperator).Name
            ElseIf TypeOf vTemp Is QDbKeyFigure Then
                vKF = CType(vTemp, QDbKeyFigure)
                Text = QDgGlobal.GetDisplayText(vKF.Name.Value, vKF.Text.ValueResolvedPlain, mTechnicalNamePresentation)
            Else
                Text = vTemp.Key

            End If

            ' Removes an empty bracket part at either end of a quoted text, so a result such as
            ' '[] Sales' becomes 'Sales'.
            If Text <> "" Then
                Text = Text.Replace("'[] ", "'") 'für den unwahrscheinlichen Fall, daß Name of Display Text leer sein sollte ...
                Text = Text.Replace(" []'", "'")
            End If
        End Get
    End Property

    Public Property StartPos() As Integer
        Get
            Return mStartPos
        End Get
        Set(ByVal Value As Integer)
            mStartPos = Value
        End Set
    End Property
    Private mStartPos As Integer

    ''' <summary>
    ''' For example, StartPos 4 and Text 'ABC' (five characters with the quotes) give EndPos 9. A
    ''' Nothing text leaves EndPos equal to StartPos.
    ''' </summary>
    Public ReadOnly Property EndPos() As Integer
        Get
            EndPos = mStartPos
            If Not Text Is Nothing Then EndPos = EndPos + Text.Length
        End Get
    End Property

    Public Overridable Property ModelObject() As IQDDisplayable
        Get
            Return mModelObject
        End Get
        Set(ByVal Value As IQDDisplayable)
            If Not mModelObject Is Value Then
                mModelObject = value
            End If
        End Set
    End Property
    Private mModelObject As IQDDisplayable

    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return Nothing
        End Get
    End Property

    Public Property Tokens() As QDcFormulaToken
        Get
            Return mTokens
        End Get
        Set(ByVal Value As QDcFormulaToken)
            mTokens = Value
        End Set
    End Property
    Private mTokens As QDcFormulaToken

    Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, ByVal iChangeDetails As QDaChangeDetailEventArgs)
        OnRedisplayNecessary(iChangeDetails)
    End Sub

    ''' <summary>
    ''' The result starts as EMPTY, and every path that matches no branch returns that default.
    ''' Error tokens, values and named objects count as operands. Operators are classified as
    ''' function first, then unary, then by priority.
    ''' </summary>
    Public Overridable Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType Implements ITokenSource.TokenType

        TokenType = QDeTokenType.EMPTY

        If TypeOf ModelObject Is QDbFormulaTokenEmpty Then
            TokenType = QDeTokenType.EMPTY
        ElseIf TypeOf ModelObject Is QDbFormulaTokenBracketOpen Then
            TokenType = QDeTokenType.OPENING_BRACKET
        ElseIf TypeOf ModelObject Is QDbFormulaTokenBracketClose Then
            TokenType = QDeTokenType.CLOSING_BRACKET
        ElseIf TypeOf ModelObject Is QDbFormulaTokenComma Then
            TokenType = QDeTokenType.COMMA
        ElseIf TypeOf ModelObject Is QDbFormulaTokenError Then
            TokenType = QDeTokenType.OPERAND
        ElseIf TypeOf ModelObject Is QDbValue Then
            TokenType = QDeTokenType.OPERAND
        ElseIf TypeOf ModelObject Is IQDNamedObject Then
            TokenType = QDeTokenType.OPERAND
        ElseIf TypeOf ModelObject Is QDbFormulaOperator Then
            With CType(ModelObject, QDbFormulaOperator)
                If .IsFunction Then
                    TokenType = QDeTokenType.FUNCTION
                ElseIf .ParamCount = 1 Then
                    TokenType = QDeTokenType.OPERATOR_UNARY
                ElseIf CanBeUnary(iCalled) And (.Name = "+" Or .Name = "-") Then
                    TokenType = QDeTokenType.OPERATOR_UNARY
                ' A binary operator with a priority outside 1 to 4 keeps the EMPTY default.
                ElseIf .Priority = 1 Then
                    TokenType = QDeTokenType.OPERATOR_PRIO_1
                ElseIf .Priority = 2 Then
                    TokenType = QDeTokenType.OPERATOR_PRIO_2
                ElseIf .Priority = 3 Then
                    TokenType = QDeTokenType.OPERATOR_PRIO_3
                ElseIf .Priority = 4 Then
                    TokenType = QDeTokenType.OPERATOR_PRIO_4
                End If
            End With
        End If
    End Function

    ''' <summary>
    ''' A sign is unary when it opens the list, or when its predecessor is an operator, a comma or
    ''' an opening bracket. For example, in "(", "-", "5" the minus follows a bracket and is unary,
    ''' while in "3", "-", "5" it follows an operand and falls through to its priority.
    ''' </summary>
    Private Function CanBeUnary(ByVal iCalled As Boolean) As Boolean
        Dim vTestPos As Integer
        Dim vToken As QDbFormulaToken

        ' IndexOf gives -1 when the token is not in its list, and that case is treated like the
        ' first position and returns True.
        vTestPos = mTokens.IndexOf(Me)

        If vTestPos > 0 Then

            vToken = mTokens(vTestPos - 1)

            ' The recursion is bounded: the predecessor's own check runs with iCalled set, and
            ' inside that call an unidentifiable neighbour returns True instead of recursing
            ' again.
            If vToken.TokenType(iCalled) = QDeTokenType.UNIDENTIFIABLE Then  'bei iCalled kann nicht das Grundsymbol für die Ermittlung von unär oder binär herangezogen werden.

                If Not iCalled Then
                    'Mit iCalled wird sicher gestellt, daß der Vater der QDbOperator ist und Mutter wieder Index ausrechnet 
                    'damit es hier nicht zu einer Umendlichen Rekursion kommt, muss allerdings das Vaterelement in Sicherheit gebracht werden
                    'um dieses in "vTestPos - 1" wieder herzustellen.

                    Return vToken.CanBeUnary(True)

                Else
                    Return True
                End If
            Else
                ' The predecessor is classified with iCalled False here, so its own unary test
                ' uses the normal path.
                Select Case vToken.TokenType(False)
                    Case QDeTokenType.OPERATOR_UNARY, QDeTokenType.OPERATOR_PRIO_1, QDeTokenType.OPERATOR_PRIO_2, QDeTokenType.OPERATOR_PRIO_3, QDeTokenType.OPERATOR_PRIO_4, QDeTokenType.COMMA, QDeTokenType.OPENING_BRACKET
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        Else
            Return True
        End If

    End Function

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)

        ' The view must implement IQDViewParts and be a QDbViewToken, otherwise these casts throw.
        CType(cView, IQDViewParts).ModelObject = ModelObject
        CType(cView, QDbViewToken).Token = Me
        cView.Name = Name
        cView.Text = Text

    End Function

    ''' <summary>
    ''' A Nothing input gives an empty collection. For example, the tokens 1, 2, ".", 5, "+", 3
    ''' become three tokens: a constant for 12.5, the plus token, and a constant for 3.
    ''' </summary>
    Friend Overloads Shared Function MeltTokens(ByVal iTokens As QDcFormulaToken) As QDcFormulaToken
        Dim vToken As QDbFormulaToken
        Dim vMeltToken As QDbFormulaToken
        Dim vMetaToken As QDbFormulaToken

        Dim vContentTokens As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)

        Dim vTokens As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)

        Dim vModelObject As IQDDisplayable

        If Not iTokens Is Nothing Then

            For Each vToken In iTokens

                vModelObject = vToken.ModelObject

                ' Values and decimal separators are only collected here, and they are flushed as
                ' one merged token when the next other token arrives.
                If TypeOf vModelObject Is QDbValue OrElse TypeOf vModelObject Is QDbFormulaTokenDecimalSeparator Then
                    vContentTokens.Add(vToken)
                Else

                    If vContentTokens.Count > 0 Then

                        vMeltToken = MeltTokens(vContentTokens, True)

                        vTokens.Add(vMeltToken)
                        vContentTokens.Clear()

                    End If

                    vMetaToken = New QDbFormulaToken(vToken.ModelObject)
                    vMetaToken.Tokens = vTokens
                    vMetaToken.StartPos = vToken.StartPos
                    ' Any token that is not a value or separator is kept unchanged, after the
                    ' pending run before it.
                    vTokens.Add(vToken)
                End If
            Next

            ' A run that reaches the end of the input has no following token to flush it, so it is
            ' merged here.
            If vContentTokens.Count > 0 Then
                vMeltToken = MeltTokens(vContentTokens, True)
                vTokens.Add(vMeltToken)
            End If

        End If

        Return vTokens

    End Function

    ''' <summary>
    ''' iDummy only selects this overload; its value is never read.
    ''' </summary>
    Private Overloads Shared Function MeltTokens(ByVal iTokens As QDcFormulaToken, ByVal iDummy As Boolean) As QDbFormulaToken
        Dim vLiteral As String
        Dim vToken As QDbFormulaToken
        Dim vIQDNamedObject As IQDNamedObject

        vLiteral = ""
        For Each vToken In iTokens
            ' The token texts are concatenated in order, so the parts 1, 2, "." and 5 give the
            ' literal 12.5.
            vLiteral = vLiteral & vToken.Text
        Next

        ' The literal becomes a constant value of the formula meta characteristic, wrapped as a
        ' single token.
        vIQDNamedObject = QDgGlobal.CreateValue(QDeLowHighFlag.Constant, vLiteral, CType(QDmMetaBase.MetaFormula, QDbCharacteristic))

        ' The merged token starts where its first part started.
        Return New QDbFormulaToken(CType(vIQDNamedObject, IQDDisplayable)) With {.StartPos = iTokens(0).StartPos, .Tokens = iTokens}

    End Function

    ''' <summary>
    ''' Both ends are inclusive, so with StartPos 4 and EndPos 9 the cursor positions 4 through 9
    ''' all hit.
    ''' </summary>
    Public Function HitTest(ByVal iCursorPosition As Long) As Boolean
        HitTest = iCursorPosition >= StartPos AndAlso iCursorPosition <= EndPos
    End Function

    ' debug
    Public Overrides ReadOnly Property _Debug() As String
        Get
            Dim sName As String
            ' A token that wraps itself takes its own name, because asking its model object for
            ' _Debug would call this property again without end.
            If Me Is ModelObject Then
                sName = Name
            ElseIf TypeOf ModelObject Is IQDDebugSupport Then
                sName = CType(ModelObject, IQDDebugSupport)._Debug
            Else
                sName = Name
            End If
            ' The class name is left-aligned and padded to ten characters, followed by the name in
            ' square brackets.
            _Debug = String.Format("{0,-10}: [{1}]", QDgDebug.DebugClassName(Me.GetType), sName)
        End Get
    End Property


    ''' <summary>
    ''' iOPER2 chooses between the second operand and its flag and the first operand and its flag.
    ''' </summary>
    Public Overloads Shared Function FromTable(ByVal isCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC, ByVal iElements As QDcElement, ByVal iOPER2 As Boolean) As QDbFormulaToken
        If iOPER2 Then
            FromTable = CreateValue(com.sap.bi.et.QueryDesigner.QDgEnum.ToOperandFlag(isCalc.O2FLG), isCalc.OPER2, iElements)
        Else
            FromTable = CreateValue(com.sap.bi.et.QueryDesigner.QDgEnum.ToOperandFlag(isCalc.O1FLG), isCalc.OPER1, iElements)
        End If
    End Function

    ''' <summary>
    ''' Each operand flag maps to one way of building a token. The Nil flag returns Nothing, and an
    ''' unknown flag or token symbol yields an error token.
    ''' </summary>
    Private Overloads Shared Function CreateValue(ByVal iValueFlag As QDeOperandFlag, ByVal iValue As String, ByVal iElements As QDcElement) As QDbFormulaToken
        Dim vIQDDisplayable As IQDDisplayable
        Dim vElement As QDbElement

        CreateValue = Nothing
        vIQDDisplayable = Nothing

        Select Case iValueFlag

            Case QDeOperandFlag.BaseKeyfigure, QDeOperandFlag.Formula, QDeOperandFlag.Variable
                ' Key figures, formulas and variables are resolved by their value through the
                ' element collection.
                vIQDDisplayable = iElements(iValue)
                If vIQDDisplayable Is Nothing Then
                    ' A missing element is loaded only when its value is exactly 25 characters
                    ' long.
                    If iValue.Length = 25 Then
                        vElement = QDbElement.Load(QDeElementType.Nil, "", iValue, "")
                        If Not vElement Is Nothing Then
                            ' The loaded element is added to the collection, so later operands
                            ' with the same value find it directly.
                            iElements.Add(vElement, True)
                            vIQDDisplayable = vElement
                        End If
                    End If
                End If
                ' An unresolved operand becomes an error token that keeps the raw value and flag.
                ' GetValue later writes that raw value back unchanged.
                If vIQDDisplayable Is Nothing Then
                    'Fehler behandlung
                    CreateValue = New QDbFormulaTokenError(iValue, iValueFlag)
                Else
                    CreateValue = New QDbFormulaToken(vIQDDisplayable)
                End If

            Case QDeOperandFlag.Constant
                vIQDDisplayable = New QDbValue(iValue)
                CreateValue = New QDbFormulaToken(vIQDDisplayable)

            Case QDeOperandFlag.InfoObject
                vIQDDisplayable = QDgGlobal.InfoObjects(iValue)
                CreateValue = New QDbFormulaToken(vIQDDisplayable)

            Case QDeOperandFlag.Operator
                ' Operators are found by their symbol, which QDbFormulaOperator uses as its key.
                vIQDDisplayable = QDbFormula.Operators(iValue)
                CreateValue = New QDbFormulaToken(vIQDDisplayable)

            Case QDeOperandFlag.Token

                ' Only these four symbols map to dedicated token classes.
                Select Case iValue
                    Case "("
                        CreateValue = New QDbFormulaTokenBracketOpen
                    Case ")"
                        CreateValue = New QDbFormulaTokenBracketClose
                    Case ","
                        CreateValue = New QDbFormulaTokenComma
                    Case "."
                        CreateValue = New QDbFormulaTokenDecimalSeparator
                    Case Else
                        com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- Unknown O1FLG", "")
                        CreateValue = New QDbFormulaTokenError(iValue, iValueFlag) 'Fehlerbehandlung
                End Select

            ' Nothing is assigned here, so a Nil operand returns Nothing.
            Case QDeOperandFlag.Nil

            Case Else
                com.sap.bi.et.common.appl.Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod & "- Unknown O1FLG", "")
                CreateValue = New QDbFormulaTokenError(iValue, iValueFlag) 'Fehlerbehandlung
        End Select
    End Function

    ''' <summary>
    ''' The value and flag are written into the same operand slot that FromTable reads, which lets a
    ''' formula pass through both methods unchanged. Every path returns True.
    ''' </summary>
    Friend Function ToTable(ByVal isCalc As com.sap.bi.et.Communication.RZX0.RSZ_X_CALC, ByVal iToTableInfo As QDbCopyInfo, ByVal iOPER2 As Boolean) As Boolean

        isCalc.OPERA = "T"
        If iOPER2 Then
            ' The flag comes from QDbFormulaLine.OperandFlag for the model object, and ToAbap
            ' turns it into the row's code.
            isCalc.OPER2 = GetValue(CType(ModelObject, IQDCollectionEntry), iToTableInfo)
            isCalc.O2FLG = com.sap.bi.et.QueryDesigner.QDgEnum.ToAbap(QDbFormulaLine.OperandFlag(CType(ModelObject, IQDCollectionEntry)))
        Else
            isCalc.OPER1 = GetValue(CType(ModelObject, IQDCollectionEntry), iToTableInfo)
            isCalc.O1FLG = com.sap.bi.et.QueryDesigner.QDgEnum.ToAbap(QDbFormulaLine.OperandFlag(CType(ModelObject, IQDCollectionEntry)))
            If isCalc.O1FLG = "" Then isCalc.O1FLG = "T" 'bei leerer Formel
        End If
        ToTable = True
    End Function

    ''' <summary>
    ''' Elements go through the global value conversion with the copy info. Error tokens return
    ''' their stored raw value, and other tokens return their Name.
    ''' </summary>
    Private Function GetValue(ByVal iValue As IQDCollectionEntry, ByVal iToTableInfo As QDbCopyInfo) As String
        GetValue = ""
        If TypeOf iValue Is QDbElement Then
            GetValue = QDgGlobal.GetValue(CType(CType(iValue, QDbElement), IQDNamedObject), iToTableInfo)
        ElseIf TypeOf iValue Is QDbFormulaTokenError Then
            GetValue = CType(iValue, QDbFormulaTokenError).mValue
        ElseIf TypeOf iValue Is QDbFormulaToken Then
            GetValue = CType(iValue, QDbFormulaToken).Name
        Else
            ' This calls the one-argument overload, which returns the Key, or an empty string for
            ' Nothing.
            GetValue = GetValue(iValue)
        End If
    End Function
    Private Function GetValue(ByVal iValue As IQDCollectionEntry) As String
        GetValue = ""
        If Not iValue Is Nothing Then GetValue = iValue.Key
    End Function
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)

        ' When the token list belongs to an element, the editing commands are allowed only if that
        ' element's achieved access is at least Change.
        If Not Me.Tokens Is Nothing AndAlso Not Me.Tokens.CollectionParent Is Nothing AndAlso TypeOf Me.Tokens.CollectionParent Is QDbElement Then
            Dim vChangeAllowed As Boolean = CType(Me.Tokens.CollectionParent, QDbElement).AccessAchieved >= QDeAccess.Change

            Select Case iCommand.Name

                Case "InsertToken", "Delete", "Cut", "Copy", "Paste", "RemoveModelObject", "DeleteToken"
                    QDgGlobal.ToCommandAllowed(vChangeAllowed, cResult)

            End Select
        End If

        ' The model object then gets its own say on every command. Token model objects use the
        ' base check to avoid calling back into this method, and a Nothing model object adds no
        ' further check.
        If TypeOf Me.ModelObject Is QDbFormulaToken Then
            MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
        ElseIf Not Me.ModelObject Is Nothing Then
            Me.ModelObject.CommandAllowed(iCommand, iCommandContext, cResult)
        End If
    End Sub

End Class

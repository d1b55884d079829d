' Defines the small formula token classes, one per kind of formula piece: an empty positioning
' token, a decimal separator, opening and closing brackets, a comma and an error token. Each class
' passes its display text to the base constructor and reports a fixed token type. Its ModelObject
' returns the token itself and ignores assignments. The empty token also builds its context menu
' and command states from its parent formula, and implements Paste. Paste inserts the pasted views
' one after another behind it through the InsertToken command, deletes cut sources, then clears
' the clipboard and refreshes command states. The error token keeps an operand flag and value and
' shows them in a corrupt-operand text.
#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
Imports com.sap.bi.nw.framework
Imports com.sap.bi.util
#End Region

''' <summary>
''' <para type="summary">
''' represents the empty token in formula or query element dialog.
''' </para>
''' <para type="description">
''' The empty token is the token that is used for positioning in the formula or the layout.
''' </para>
''' </summary>
''' <remarks>
''' recommended values for initializing the empty token (QDbFormulaTokenEmpty) server object
''' are Empty and Null
''' </remarks>
Friend Class QDbFormulaTokenEmpty
    Inherits QDbFormulaToken

    ''' <exclude />
    Public Sub New()
        ' The base receives a single space as the token text; Name and Text below both return
        ' mName, so they report the same string.
        MyBase.New(" ")
    End Sub


#Region "Properties"

    ''' <exclude />
    ''' <summary>
    ''' get&amp;set - the parent token of the token in the hierarchical tree
    ''' </summary>
    Private mParentToken As QDbFormulaToken
    ''' <summary>
    ''' Declared Overloads, so this property and its field hide rather than override the base
    ''' member; code holding the token through a base-typed reference reads the base property, not
    ''' mParentToken.
    ''' </summary>
    Public Overloads Property ParentToken() As QDbFormulaToken
        Get
            Return mParentToken
        End Get
        Set(ByVal Value As QDbFormulaToken)
            mParentToken = Value
        End Set
    End Property


    Public Overrides ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public Overrides ReadOnly Property Text() As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' The model object is the token itself; the setter discards any value, so assignments have no
    ''' effect.
    ''' </summary>
    Public Overrides Property ModelObject() As IQDDisplayable
        Get
            Return Me
        End Get
        Set(ByVal value As IQDDisplayable)
        End Set
    End Property

#End Region 'Properties


    ''' <summary>
    ''' iCalled is ignored; the type is always EMPTY.
    ''' </summary>
    Public Overrides Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
        Return QDeTokenType.EMPTY
    End Function

    ''' <summary>
    ''' Clipboard entries are always added; structure-member or new-cell entries are added by the
    ''' type of the formula owning the token collection; the accumulated flags then go to the base
    ''' class.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard
        If TypeOf Tokens.CollectionParent Is QDbStructureMemberFormula Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.StructureMember
        ElseIf TypeOf Tokens.CollectionParent Is QDbCellFormula Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.CellNew
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ''' <exclude />
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        ' Commands are matched by name: paste, token deletion and new selection/formula are
        ' enabled, while cut, copy and delete are disabled because the empty token carries no
        ' content; any other name leaves cResult as it came before the base class is consulted.
        Select Case iCommand.Name
            Case "Paste"
                ToCommandAllowed(True, cResult)
            Case "DeleteToken"
                ToCommandAllowed(True, cResult)
            Case "Cut", "Copy", "Delete"
                ToCommandAllowed(False, cResult)
            Case "NewSelection", "NewFormula"
                ToCommandAllowed(True, cResult)
            Case Else
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Returns OnAndBelow only when a source is available and it is an element, a value type, a
    ''' formula token or an operator; otherwise the function ends without Return and yields the
    ''' enum's default value.
    ''' </summary>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        If cPasteInfo.SourceAvailable Then
            If cPasteInfo.SourceIsElement OrElse cPasteInfo.SourceIsValueType OrElse TypeOf cPasteInfo.Source Is QDbFormulaToken OrElse TypeOf cPasteInfo.Source Is QDbFormulaOperator Then
                Return QDeRelativePositions.OnAndBelow
            End If
        End If
    End Function

    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim lCommandContext As QDbCommandContext = Nothing
        Dim lCommandInsertToken As QDbCommandInsertToken = Nothing
        Dim lFormula As QDbFormula = Nothing
        Dim lToken As QDbViewToken = Nothing
        Dim lView As IQDView = Nothing
        Dim i As Integer = 0
        Dim lCurrentToken As QDbFormulaToken = Nothing

        ' Precondition: the current command window must be a QDfEditElement whose detail editor is
        ' a QDuFormula, otherwise the CType casts throw InvalidCastException.
        lFormula = CType(CType(iPasteInfo.ApplicationData.CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula).Formula
        lCommandInsertToken = CType(iPasteInfo.ApplicationData.CurrentCommandManager.CommandGet("InsertToken"), QDbCommandInsertToken)

        ' The first source view is inserted directly after this empty token; the loop below
        ' handles the remaining views, so several pasted views keep their order.
        If iPasteInfo.SourceViews.Count > 0 Then
            lView = iPasteInfo.SourceViews(i)
            ' A view that would make the formula refer to itself is not inserted; error message 14
            ' is raised with the view's text and the paste continues with the next view.
            If Not lCommandInsertToken.IsCircularReference(lFormula, lView.ModelObject) Then
                ' Empty tokens in the selection are skipped; each real insertion becomes the
                ' formula's current token, with the edit position after it, and ProcessEmptyTokens
                ' runs after every insertion.
                If Not TypeOf lView.ModelObject Is QDbFormulaTokenEmpty Then
                    lFormula.CurrentToken = lCommandInsertToken.InsertToken(Me, QDeEditPosition.after, lView.ModelObject)
                    lCurrentToken = lFormula.CurrentToken
                    lFormula.EditPosition = QDeEditPosition.after
                    lFormula.ProcessEmptyTokens()
                End If
            Else
                QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 14, "R9E", lView.ModelObject.Text, "", "", "", False)
            End If

            If iPasteInfo.SourceViews.Count > 1 Then
                For i = 1 To iPasteInfo.SourceViews.Count - 1
                    lView = iPasteInfo.SourceViews(i)
                    If Not lCommandInsertToken.IsCircularReference(lFormula, lView.ModelObject) Then
                        If Not TypeOf lView.ModelObject Is QDbFormulaTokenEmpty Then
                            ' If no current token is set (for example when the first view was
                            ' skipped), insertion falls back to the formula's first token.
                            If lFormula.CurrentToken Is Nothing Then
                                lFormula.CurrentToken = lFormula.Tokens(0)
                            End If
                            ' The anchor is the current token if it is empty, else that token's
                            ' EmptyToken. Example: pasting A then B puts A after this token, then
                            ' B after A's empty token, giving "A B".
                            If TypeOf lFormula.CurrentToken Is QDbFormulaTokenEmpty Then
                                lFormula.CurrentToken = lCommandInsertToken.InsertToken(lFormula.CurrentToken, QDeEditPosition.after, lView.ModelObject)
                            Else
                                lFormula.CurrentToken = lCommandInsertToken.InsertToken(lFormula.CurrentToken.EmptyToken, QDeEditPosition.after, lView.ModelObject)
                            End If
                            ' lCurrentToken remembers the last inserted token so it can be
                            ' restored after the cut sources are deleted; it stays Nothing if
                            ' nothing was inserted.
                            lCurrentToken = lFormula.CurrentToken
                            lFormula.EditPosition = QDeEditPosition.after
                            lFormula.ProcessEmptyTokens()
                        End If
                    Else
                        QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 14, "R9E", lView.ModelObject.Text, "", "", "", False)
                    End If
                Next
            End If
        End If

        ' delete source view
        If iPasteInfo.IsCut AndAlso TypeOf iPasteInfo.SourceView Is QDbViewToken Then
            ' For a cut, every source view except empty tokens is collected and removed through
            ' the DeleteToken command in a FormulaEdit context.
            Dim lViews As New QDcView(QDgGlobal.DisplayClassAndMethod & "- DeleteViews")
            ' For Each casts each source view to QDbViewToken.
            For Each lToken In iPasteInfo.SourceViews
                If Not TypeOf lToken.Token Is QDbFormulaTokenEmpty Then
                    lViews.Add(lToken, False)
                End If
            Next
            lCommandContext = New QDbCommandContext(QDeAreaType.FormulaEdit, lViews)
            CType(iPasteInfo.ApplicationData.CurrentCommandManager.CommandGet("DeleteToken", lCommandContext), QDbCommandDeleteToken).DeleteToken(lFormula)
            ' Deletion can move the current token, so it is reset to the last inserted token.
            lFormula.CurrentToken = lCurrentToken
        End If

        ' processing
        iPasteInfo.ApplicationData.CurrentCommandManager.CommandPostprocessing(lCommandInsertToken)
        ' The clipboard is cleared after every paste, even a plain copy, and command states are
        ' refreshed for the current context; True is returned whether or not anything was
        ' inserted.
        iPasteInfo.ApplicationData.CurrentCommandManager.Clipboard = Nothing
        iPasteInfo.ApplicationData.CurrentCommandManager.UpdateAllCommandStates(iPasteInfo.ApplicationData.CurrentCommandManager.CurrentCommandContext)

        Return True
    End Function


End Class 'QDbFormulaTokenEmpty


''' <summary>
''' <para type="summary">
''' represents a decimal separator. 
''' </para>
''' </summary>
Friend Class QDbFormulaTokenDecimalSeparator
    Inherits QDbFormulaToken

    ''' <exclude />
    Public Sub New()
        ' The decimal separator reports OPERAND below, so it counts as part of an operand rather
        ' than as an operator.
        MyBase.New(".")
    End Sub

    Public Overrides Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
        Return QDeTokenType.OPERAND
    End Function


#Region "Properties"
    ''' <summary>
    ''' Name and Text are fixed to "." instead of reading mName.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "."
        End Get
    End Property

    Public Overrides ReadOnly Property Text() As String
        Get
            Return "."
        End Get
    End Property

    Public Overrides Property ModelObject() As IQDDisplayable
        Get
            Return Me
        End Get
        Set(ByVal value As IQDDisplayable)
        End Set
    End Property
#End Region 'Properties


End Class 'QDbFormulaTokenDecimalSeparator


''' <summary>
''' <para type="summary">
''' represents a opening bracket
''' </para>
''' </summary>
Friend Class QDbFormulaTokenBracketOpen
    Inherits QDbFormulaToken

    ''' <exclude />
    Public Sub New()
        ' The bracket's only behaviour beyond its text is the OPENING_BRACKET type reported below.
        MyBase.New("(")
    End Sub

#Region "Properties"
    Public Overrides Property ModelObject() As IQDDisplayable
        Get
            Return Me
        End Get
        Set(ByVal value As IQDDisplayable)
        End Set
    End Property

#End Region 'Properties

    Public Overrides Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
        Return QDeTokenType.OPENING_BRACKET
    End Function

End Class 'QDbFormulaTokenBracketOpen

''' <summary>
''' <para type="summary">
''' represents a closing bracket.
''' </para>
''' </summary>
Friend Class QDbFormulaTokenBracketClose
    Inherits QDbFormulaToken

    ''' <exclude />
    Public Sub New()
        ' Mirror of the opening bracket, reporting CLOSING_BRACKET.
        MyBase.New(")")
    End Sub

#Region "Properties"
    Public Overrides Property ModelObject() As IQDDisplayable
        Get
            Return Me
        End Get
        Set(ByVal value As IQDDisplayable)
        End Set
    End Property
#End Region 'Properties

    Public Overrides Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
        Return QDeTokenType.CLOSING_BRACKET
    End Function

End Class 'QDbFormulaTokenBracketClose

''' <summary>
''' <para type="summary">
''' represents a comma token in the formula.
''' </para>
''' </summary>
Friend Class QDbFormulaTokenComma
    Inherits QDbFormulaToken

    ''' <exclude />
    Public Sub New()
        ' The comma reports the COMMA token type and otherwise relies on the base class.
        MyBase.New(",")
    End Sub

#Region "Properties"
    Public Overrides Property ModelObject() As IQDDisplayable
        Get
            Return Me
        End Get
        Set(ByVal value As IQDDisplayable)
        End Set
    End Property
#End Region 'Properties

    Public Overrides Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
        Return QDeTokenType.COMMA
    End Function

End Class 'QDbFormulaTokenComma

''' <summary>
''' Carries an operand value and its flag that the formula could not use, and displays them as a
''' corrupt entry.
''' </summary>
Friend Class QDbFormulaTokenError
    Inherits QDbFormulaToken


    ''' <exclude />
    Public Sub New()
        MyBase.New("ERROR")
    End Sub

    ''' <exclude />
    Public Sub New(ByVal iValue As String, ByVal iValueFlag As QDeOperandFlag)
        ' The default constructor leaves the flag Nil and the value an empty string; this one
        ' stores both after the base constructor has run.
        MyBase.New("ERROR")
        mValue = iValue
        mValueFlag = iValueFlag
    End Sub

    ''' <summary>
    ''' get&amp;set - the value flag containing the type of the operand
    ''' </summary>
    Friend mValueFlag As QDeOperandFlag = QDeOperandFlag.Nil

    ''' <summary>
    ''' get&amp;set - the value of the operand - can be a BEx element key, G value or a string value
    ''' </summary>
    Friend mValue As String = ""


#Region "Properties"
    Public Overrides Property ModelObject() As IQDDisplayable
        Get
            Return Me
        End Get
        Set(ByVal value As IQDDisplayable)
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ERROR"
        End Get
    End Property

    Public Overrides ReadOnly Property Text() As String
        Get
            ' The flag name and the value fill the &1 and &2 placeholders, and the result is
            ' wrapped in exclamation marks; with the default wording, flag F and value "K1" give
            ' "!F 'K1' is corrupt!".
            Return String.Format("!{0}!", QDgGlobal.TextPool("559", "&1 '&2' is corrupt", New String() {mValueFlag.ToString, mValue}))
        End Get
    End Property
#End Region 'Properties

    Public Overrides Function TokenType(Optional ByVal iCalled As Boolean = False) As QDeTokenType
        Return QDeTokenType.ERROR 'Else handled as STRING
    End Function

    ''' <summary>
    ''' The base is not called, so deleting the token is the only menu entry this token adds.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        cPopupMenu = cPopupMenu Or QDePopupMenu.DeleteToken
    End Sub

    ''' <summary>
    ''' Every command except DeleteToken is marked disallowed before the base class adds its own
    ''' checks.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "DeleteToken"
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case Else
                QDgGlobal.ToCommandAllowed(False, cResult)
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

End Class  'QDbFormulaTokenError

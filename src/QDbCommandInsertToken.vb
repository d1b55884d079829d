' Inserts the operands or operators selected in the calling context into the formula token list of
' the open formula editor dialog. ExecuteCommand can delete the current selection through the
' DeleteToken command, then fixes the insertion point and passes each selected model object
' through IsCircularReference and InsertToken. InsertToken turns the object into a token with
' NewToken and surrounds it with empty placeholder tokens. For functions, InsertFunction adds
' brackets and argument slots. The last insertion point is kept in mCurrentToken for
' NewCommandContext.
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.detom

Friend Class QDbCommandInsertToken
    Inherits QDbCommandBase

    ''' <summary>
    ''' Insertion point returned by the last InsertToken call. When set, NewCommandContext builds a
    ''' FormulaEdit context from this token's views.
    ''' </summary>
    Dim mCurrentToken As IQDDisplayable = Nothing

    Protected Overrides Sub Init()
        Init("InsertToken", -1, "ZZF", "Insert into Formula")
    End Sub
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Not context dependent: whether the command is enabled comes only from the open formula
        ' dialog, as checked in UpdateVisibleState.
        pIsContextDependent = False
        pContextChangedForce = True
    End Sub
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides ReadOnly Property NewCommandContext() As QDbCommandContext
        Get
            Dim lCommandContext As QDbCommandContext = Nothing
            Dim lViews As QDcView = Nothing

            If mCurrentToken IsNot Nothing Then
                mCurrentToken.OnViewsGet(lViews)
                lCommandContext = New QDbCommandContext(QDeAreaType.FormulaEdit, lViews)
            Else
                lCommandContext = MyBase.NewCommandContext
            End If
            Return lCommandContext
        End Get
    End Property

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lViews As QDcView = Nothing
        Dim lView As IQDView
        Dim lCurrentToken As QDbFormulaToken = Nothing
        Dim lFormula As QDbFormula
        Dim lCommandContext As QDbCommandContext = Nothing
        Dim lDelViews As QDcView = New QDcView(QDgGlobal.DisplayClassAndMethod + "- DeleteViews")
        Dim lToken As QDbViewToken = Nothing

        ' The formula is always taken from the detail editor of the window of the current command
        ' manager, which must be a formula edit dialog.
        lFormula = CType(CType(CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula).Formula
        ' Token list changes are batched between BeginInit and EndInit. The early exit below also
        ' calls EndInit so the pair stays matched.
        lFormula.Tokens.BeginInit()
        ' delete the current selection if necessary
        If lFormula.EditPosition = QDeEditPosition.on Then
            lViews = CType(CType(CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula).EditControl.SelectedViewNodes(False)
            For Each lToken In lViews
                ' is not a QDbFormulaDeleteable
                If Not TypeOf lToken.Token Is QDbFormulaTokenEmpty Then
                    lDelViews.Add(lToken, False)
                End If
            Next
            lCommandContext = New QDbCommandContext(QDeAreaType.FormulaEdit, lDelViews)
            CType(CurrentCommandManager.CommandGet("DeleteToken", lCommandContext), QDbCommandDeleteToken).DeleteToken(lFormula)
        End If

        ' get current token
        If lFormula.CurrentToken Is Nothing Then
            If lFormula.Tokens.Count > 0 Then
                lFormula.CurrentToken = lFormula.Tokens.Item(lFormula.Tokens.Count - 1)
                lCurrentToken = lFormula.CurrentToken
            Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "current token in formula is nothing", "")
                lFormula.Tokens.EndInit()
                Exit Function
            End If
        Else
            lCurrentToken = lFormula.CurrentToken
        End If

        ' A non-empty current token that has an attached empty token is swapped for it, so
        ' insertion starts from the placeholder.
        If Not TypeOf lCurrentToken Is QDbFormulaTokenEmpty AndAlso lCurrentToken.EmptyToken IsNot Nothing Then
            lCurrentToken = lCurrentToken.EmptyToken
        End If

        ' iterate through selected operands and insert them
        For Each lView In CurrentCommandContext.Views
            ' insert modeltoken after current selected token
            If Not IsCircularReference(lFormula, lView.ModelObject) Then
                ' Each inserted token's returned position becomes the anchor for the next one, so
                ' several selected operands appear in selection order.
                lCurrentToken = InsertToken(lCurrentToken, lFormula.EditPosition, lView.ModelObject)
            Else
                ' A circular operand is reported with a message and skipped, while the remaining
                ' operands are still inserted.
                QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 14, "R9E", lView.ModelObject.Text, "", "", "", False)
            End If
        Next

        lFormula.CurrentToken = lCurrentToken
        ' The position moves to "after" and the empty tokens are processed before the formula is
        ' flagged changed.
        lFormula.EditPosition = QDeEditPosition.after
        ' must not be redisplayed
        lFormula.ProcessEmptyTokens()
        lFormula.Changed(False) = True

        lFormula.Tokens.EndInit()
        Return True
    End Function

    'test if the formula contains the formula after insert
    Public Function IsCircularReference(ByVal iFormula As QDbFormula, ByVal iInsertModelObject As IQDDisplayable) As Boolean
        Dim lResult As Boolean = False
        Dim lCellReference As QDbCellReference = Nothing

        ' An element is circular when its deep usage list contains the formula. A cell reference
        ' is circular when either of its coordinates is the formula itself.
        If TypeOf iInsertModelObject Is QDbElement Then
            lResult = CType(iInsertModelObject, QDbElement).UsingDeep().Contains(CType(iFormula, QDbElement))
        End If

        If Not lResult AndAlso TypeOf iInsertModelObject Is QDbCellReference Then
            lCellReference = CType(iInsertModelObject, QDbCellReference)
            lResult = lCellReference.Coordinate1 Is iFormula OrElse lCellReference.Coordinate2 Is iFormula
        End If

        Return lResult

    End Function

    ' inserts one token into the list
    ' add one empty token before and after
    ' returns an empty token after the inserted one
    Public Function InsertToken(ByVal iCurrentToken As QDbFormulaToken, ByVal iEditPosition As QDeEditPosition, _
                                ByVal iInsertModelObject As IQDDisplayable) As QDbFormulaToken
        Dim lNewPosition As QDbFormulaToken = Nothing
        Dim lToken As QDbFormulaToken = Nothing
        Dim lTokenEmptyBefore As QDbFormulaTokenEmpty = Nothing
        Dim lTokenEmptyAfter As QDbFormulaTokenEmpty = Nothing
        Dim lFormula As QDbFormula

        ' generate object to insert
        lToken = NewToken(iInsertModelObject)

        ' generate two empty token
        lToken.Tokens = iCurrentToken.Tokens
        lTokenEmptyBefore = New QDbFormulaTokenEmpty
        lTokenEmptyBefore.Tokens = iCurrentToken.Tokens
        lTokenEmptyAfter = New QDbFormulaTokenEmpty
        lTokenEmptyAfter.Tokens = iCurrentToken.Tokens

        If lToken IsNot Nothing AndAlso lToken.Tokens IsNot Nothing Then
            lToken.Tokens.BeginInit()
        End If
        ' Each insert goes to the slot right after iCurrentToken, so later inserts land in front
        ' of earlier ones. From [A] the steps give [A, EB], [A, T, EB] and then [A, EA, T, EB].
        ' lTokenEmptyBefore therefore ends up after the new token.
        iCurrentToken.Tokens.Insert(iCurrentToken.Tokens.IndexOf(iCurrentToken) + 1, lTokenEmptyBefore)
        iCurrentToken.Tokens.Insert(iCurrentToken.Tokens.IndexOf(iCurrentToken) + 1, lToken)
        iCurrentToken.Tokens.Insert(iCurrentToken.Tokens.IndexOf(iCurrentToken) + 1, lTokenEmptyAfter)

        ' In the "on" position the new token itself is returned. Otherwise the empty token that
        ' follows it is returned, and for a function the first argument slot from InsertFunction
        ' is returned.
        If iEditPosition = QDeEditPosition.on Then
            lNewPosition = lToken
        Else
            lNewPosition = lTokenEmptyBefore
        End If

        If lToken.TokenType(False) = QDeTokenType.FUNCTION Then
            lNewPosition = InsertFunction(lToken)
        End If

        lFormula = CType(CType(CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula).Formula
        mCurrentToken = lNewPosition

        If lFormula IsNot Nothing AndAlso lFormula.Tokens IsNot Nothing Then
            lFormula.Tokens.EndInit()
        End If
        lFormula.Changed(False) = True

        Return lNewPosition
    End Function

    ''' <summary>
    ''' Every insert uses the same index right after the function token, so the pieces are added in
    ''' reverse order. For ParamCount 2 the result is F ( _ , _ ) _. With a ParamCount of 1 or less
    ''' no comma is added, giving F ( _ ) _. The returned token is the first argument slot.
    ''' </summary>
    Private Function InsertFunction(ByVal iFunctionToken As QDbFormulaToken) As QDbFormulaToken
        Dim lFormulaOperator As QDbFormulaOperator = CType(iFunctionToken.ModelObject, QDbFormulaOperator)
        Dim lIndex As Integer
        Dim lBracketOpen As New QDbFormulaTokenBracketOpen
        Dim lBracketClose As New QDbFormulaTokenBracketClose
        Dim lEmptyBefore As New QDbFormulaTokenEmpty
        Dim lEmptyAfter As New QDbFormulaTokenEmpty
        Dim lComma As QDbFormulaTokenComma = Nothing
        Dim lEmpty As QDbFormulaTokenEmpty = Nothing
        Dim i As Integer = 1

        lIndex = iFunctionToken.Tokens.IndexOf(iFunctionToken) + 1

        lBracketClose.Tokens = iFunctionToken.Tokens
        lEmptyAfter.Tokens = iFunctionToken.Tokens

        iFunctionToken.Tokens.Insert(lIndex, lEmptyAfter)
        iFunctionToken.Tokens.Insert(lIndex, lBracketClose)

        While i < lFormulaOperator.ParamCount
            lComma = New QDbFormulaTokenComma
            lEmpty = New QDbFormulaTokenEmpty
            lComma.Tokens = iFunctionToken.Tokens
            lEmpty.Tokens = iFunctionToken.Tokens
            iFunctionToken.Tokens.Insert(lIndex, lEmpty)
            iFunctionToken.Tokens.Insert(lIndex, lComma)
            i += 1
        End While
        lBracketOpen.Tokens = iFunctionToken.Tokens
        lEmptyBefore.Tokens = iFunctionToken.Tokens
        iFunctionToken.Tokens.Insert(lIndex, lEmptyBefore)
        iFunctionToken.Tokens.Insert(lIndex, lBracketOpen)
        Return lEmptyBefore
    End Function

    ' create a new token depending on the ModelObject Type
    Private Function NewToken(ByVal iModelObject As IQDDisplayable) As QDbFormulaToken
        Dim lNewToken As QDbFormulaToken
        If TypeOf iModelObject Is QDbFormulaTokenEmpty Then
            lNewToken = New QDbFormulaTokenEmpty
        ElseIf TypeOf iModelObject Is QDbFormulaTokenBracketOpen Then
            lNewToken = New QDbFormulaTokenBracketOpen
        ElseIf TypeOf iModelObject Is QDbFormulaTokenBracketClose Then
            lNewToken = New QDbFormulaTokenBracketClose
        ElseIf TypeOf iModelObject Is QDbFormulaTokenComma Then
            lNewToken = New QDbFormulaTokenComma
        ElseIf TypeOf iModelObject Is QDbFormulaTokenDecimalSeparator Then
            lNewToken = New QDbFormulaTokenDecimalSeparator
        ElseIf TypeOf iModelObject Is QDbFormulaTokenError Then
            Dim lErrorToken As QDbFormulaTokenError
            lErrorToken = CType(iModelObject, QDbFormulaTokenError)
            lNewToken = New QDbFormulaTokenError(lErrorToken.mValue, lErrorToken.mValueFlag)
        Else
            lNewToken = New QDbFormulaToken(iModelObject)
        End If
        Return lNewToken
    End Function

    ''' <summary>
    ''' The first argument passed to SetVisibility is always True. The second is True only when the
    ''' current window is a formula edit dialog whose formula holds Update access or higher.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lChangeAllowed As Boolean = False
        Dim lFormula As QDbFormula = Nothing

        ' only visible if formula is already in changeing mode
        If CurrentCommandManager IsNot Nothing AndAlso CurrentCommandManager.Window IsNot Nothing Then
            If TypeOf CurrentCommandManager.Window Is QDfEditElement Then
                Dim lDialog As QDfEditElement = CType(CurrentCommandManager.Window, QDfEditElement)
                If lDialog.DetailEditor IsNot Nothing AndAlso TypeOf lDialog.DetailEditor Is QDuFormula Then
                    lFormula = CType(lDialog.DetailEditor, QDuFormula).Formula
                    If lFormula IsNot Nothing Then
                        lChangeAllowed = lFormula.AccessAchieved >= QDeAccess.Update
                    End If
                End If
            End If
        End If
        SetVisibility(True, lChangeAllowed, iForce)
    End Sub
End Class

''' <summary>
''' Löschen eines oder mehrerer markierter Token aus einer DbFormula.
''' </summary>
Friend Class QDbCommandDeleteToken
	Inherits QDbCommandBase

	''' <summary>
	''' Initaliserungsmethode.
	''' </summary>
	Protected Overrides Sub Init()

		Init("DeleteToken", QDgConstants.IconId.Delete, "182", "Remove")
	End Sub

	''' <summary>
	''' Initaliserungsmethode.
	''' </summary>
	''' <param name="iName">InternalKey des Commands</param>
	''' <param name="iIconId">Icon-Id</param>
	''' <param name="iTextKey">Text-Key</param>
	''' <param name="iDefaultText">Default-Text</param>
	Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
		MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
		pIsContextDependent = True
	End Sub

	''' <summary>
	''' Initialisierung mit Verweis auf Querydaten.
	''' </summary>
	''' <param name="iApplicationData">Application-Data</param>
	Public Sub New(ByVal iApplicationData As QDbApplicationData)

		MyBase.New(iApplicationData)
	End Sub

	''' <summary>
	''' Initialisierung mit Command.
	''' </summary>
	''' <param name="iCommand">Command mit dem initialisiert wird.</param>
	Public Sub New(ByVal iCommand As QDbCommandBase)
		MyBase.New(iCommand)
	End Sub

	''' <summary>
	''' Durchführung des Commands
	''' </summary>
	''' <returns>Kommando-Erfolg (True = erfolgreich, False = nicht erfolgreich)</returns>
	Protected Overrides Function ExecuteCommand() As Boolean
		Dim lReturnValue As Boolean = False
		Dim lFormula As QDbFormula

		' The current window is expected to be a QDfEditElement whose detail editor is a
		' QDuFormula; any other type fails the cast.
		lFormula = CType(CType(CurrentCommandManager.Window, QDfEditElement).DetailEditor, QDuFormula).Formula
		' Deletion requires the formula's achieved access to be at least QDeAccess.Text.
		If lFormula IsNot Nothing AndAlso lFormula.AccessAchieved >= QDeAccess.Text Then
			lReturnValue = DeleteToken(lFormula)
		End If

		Return lReturnValue
	End Function

	''' <summary>
	''' deletes one or more dbtokens with or without conditions
	''' </summary>
	''' <returns>True if all tokens get deleted</returns>
	Public Function DeleteToken(ByVal iFormula As QDbFormula) As Boolean
		Dim lReturnValue As Boolean = True
		Dim lDbFormula As QDbFormula = iFormula
		Dim lFocusToken As QDbFormulaToken = Nothing
		Dim lTokenIndex As Integer = 0
		Dim lEmptyToken As QDbFormulaTokenEmpty = Nothing

		For Each lstringToken As QDbViewToken In CurrentCommandContext.Views
			lFocusToken = lstringToken.Token

			' The position is taken before removal so the cursor can be placed next to the
			' deleted token.
			lTokenIndex = lDbFormula.Tokens.IndexOf(lFocusToken)

			' Non-deletable tokens are skipped and do not mark the formula as changed.
			If lFocusToken.Deletable Then
				' An empty token is removed together with its parent token, and a normal token
				' together with its empty token. The Contains checks keep a pair from being
				' removed twice when both halves are selected.
				If TypeOf (lFocusToken) Is QDbFormulaTokenEmpty Then
					lEmptyToken = CType(lFocusToken, QDbFormulaTokenEmpty)
					If lDbFormula.Tokens.Contains(lEmptyToken) Then
						lDbFormula.Tokens.Remove(lEmptyToken)
						' The cursor moves to the token before the removed one. Removing index
						' 3 leaves index 2.
						lTokenIndex = lTokenIndex - 1
					End If

					If lEmptyToken.ParentToken IsNot Nothing AndAlso lDbFormula.Tokens.Contains(lEmptyToken.ParentToken) Then
						' When the parent is removed too, the cursor position is recomputed
						' from the parent, so it lands before the parent.
						lTokenIndex = lDbFormula.Tokens.IndexOf(lEmptyToken.ParentToken)
						lDbFormula.Tokens.Remove(lEmptyToken.ParentToken)
						lTokenIndex = lTokenIndex - 1
					End If

				Else
					If lDbFormula.Tokens.Contains(lFocusToken) Then
						lDbFormula.Tokens.Remove(lFocusToken)
						lTokenIndex = lTokenIndex - 1
					End If

					If lFocusToken.EmptyToken IsNot Nothing AndAlso lDbFormula.Tokens.Contains(lFocusToken.EmptyToken) Then
						lTokenIndex = lDbFormula.Tokens.IndexOf(lFocusToken.EmptyToken)
						lDbFormula.Tokens.Remove(lFocusToken.EmptyToken)
						lTokenIndex = lTokenIndex - 1
					End If
				End If
				lDbFormula.Changed(False) = True
			End If
		Next

		' Runs once after all removals, not once per token.
		lDbFormula.ProcessEmptyTokens()

		' Only the last processed view determines the cursor. Below 0 it goes to the first
		' token, past the end to the last token.
		If lTokenIndex < 0 Then
			lDbFormula.CurrentToken = lDbFormula.Tokens.Item(0)
		ElseIf lTokenIndex >= 0 AndAlso lTokenIndex < lDbFormula.Tokens.Count Then
			lDbFormula.CurrentToken = lDbFormula.Tokens.Item(lTokenIndex)
		Else
			lDbFormula.CurrentToken = lDbFormula.Tokens.Item(lDbFormula.Tokens.Count - 1)
		End If

		lDbFormula.EditPosition = QDeEditPosition.after

		Return lReturnValue

	End Function

	''' <summary>
	''' gibt die Model-Referenz des Tokens frei.
	''' Wenn alle Token die auf denselben Table zeigen gelöscht werden, dann wird die Referenz auch freigegeben.  
	''' </summary>
	''' <param name="iToken">Token der gelöscht werden soll.</param>
	''' <param name="iFormula">Formula in der gelöscht werden soll</param>
	Private Sub DeleteReference(ByVal iToken As QDbFormulaToken, ByVal iFormula As QDbFormula)
		Dim lDbElement As QDbElement = Nothing
		Dim lDbToken As QDbFormulaToken = Nothing
		Dim lTokenReferenceRemove As Boolean = True

		If TypeOf iToken.ModelObject Is QDbElement Then
			lDbElement = CType(iToken.ModelObject, QDbElement)

			For Each lDbToken In iFormula.Tokens
				' Comparison is by reference. The element stays in Using while any other token
				' still points to it.
				If lDbToken IsNot iToken AndAlso lDbToken.ModelObject Is lDbElement Then
					lTokenReferenceRemove = False
				End If
			Next

			If iFormula.Using.Contains(lDbElement) Then
				If lTokenReferenceRemove Then
					iFormula.UsingRemove(lDbElement)
				End If
			End If
		End If
	End Sub
End Class

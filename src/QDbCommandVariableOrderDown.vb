''' <summary>
''' Verschiebt die markierten Variablen um eine Position nach unten.
''' </summary>
Friend Class QDbCommandVariableOrderDown
	Inherits QDbCommandBase

	''' <summary>
	''' Definiert Standardwerte
	''' </summary>
	Protected Overrides Sub Init()

		' The text key is looked up by QDgGlobal.TextPool; the last argument is the fallback
		' text.
		Init("VariableOrderDown", QDgConstants.IconId.Down, "400", "Variable Order Down")

	End Sub

	''' <summary>
	''' Definiert Standardwerte
	''' </summary>
	''' <param name="iName">Name</param>
	''' <param name="iIconId">Icon</param>
	''' <param name="iTextKey">Textschlüssel</param>
	''' <param name="iDefaultText">Defaulttext</param>
	Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)

		MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
		' The moved variable stays selected, so the buttons are set again for its new place.
		pContextChangedForce = True

	End Sub

	''' <summary>
	''' Initialisiert neue Instanz von QDbCommandVariableOrderDown. 
	''' </summary>
	''' <param name="iApplicationData">QDbApplicationData: Referenz zu den applikationsbezogenen Daten der Query</param>
	Public Sub New(ByVal iApplicationData As QDbApplicationData)

		MyBase.New(iApplicationData)

	End Sub

	''' <summary>
	''' Initialisierung mit Instanz von QDbCommandBase
	''' </summary>
	''' <param name="iCommand">Referenz zu instanziierter QDbCommand</param>
	Public Sub New(ByVal iCommand As QDbCommandBase)

		MyBase.New(iCommand)

	End Sub

	''' <summary>
	''' Durchführung des Commands
	''' </summary>
	''' <returns>Kommando-Erfolg (True = erfolgreich, False = nicht erfolgreich)</returns>
	Protected Overrides Function ExecuteCommand() As Boolean

		Dim lQuery As QDbQuery
		Dim lDbVariable As QDbVariable
		Dim lIndex As Integer = -1
		Dim lOrderChanged As Boolean = False

		lQuery = ApplicationData.Query

		If CurrentCommandContext.Views Is Nothing Then

			com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() + " no views in commandcontext", "")

		Else

			' Inserting each variable at index 0 reverses the selection order, so the last
			' selected variable moves first. For a selection listed as positions 2 and 3, 3
			' goes to 4 before 2 goes to 3, and the two keep their relative order instead of
			' swapping.
			Dim lSortedVariables As New QDcVariable(QDgGlobal.DisplayClassAndMethod())
			For Each lDbViewNode As QDbViewNode In CurrentCommandContext.Views
				lDbVariable = CType(lDbViewNode.ModelObject, QDbVariable)
				lSortedVariables.Insert(0, lDbVariable, False)
			Next

			For Each lDbVariable In lSortedVariables
				lIndex = lQuery.VariableOrder.Using.IndexOf(lDbVariable)
				' A variable already in the last position stays put. With Count 5 and index 4,
				' 5 > 5 is false.
				If lQuery.VariableOrder.Using.Count > lIndex + 1 Then
					' Assigning to the IndexOf property repositions the variable within
					' VariableOrder.Using.
					lQuery.VariableOrder.Using.IndexOf(lDbVariable) = lIndex + 1
					' Keeps the moved variable focused after the redisplay.
					lDbVariable.FocusOnNextRefresh = QDeAreaType.QueryVariable
					lOrderChanged = True
				End If
			Next

			' Redisplay and the query's changed flag are only triggered when at least one
			' variable actually moved.
			If lOrderChanged Then
				lQuery.VariableOrder.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
				lQuery.Changed(False) = True
			End If

		End If

		Return lOrderChanged
	End Function

	''' <summary>
	''' überschreibt Handler. Wird aufgerufen, wenn der status des commands bestimmt werden soll.
	''' </summary>
	''' <param name="iForce">generelle Anzeige des Kommado-Icons</param>
	Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = Nothing)

		' Without a context the command is shown and enabled.
		SetVisibility(True, True, iForce)

	End Sub

	''' <summary>
	''' überschreibt Funktion. Wird aufgerufen, wenn der status des commands bestimmt werden soll. Sichtbarkeit
	''' und Verfügbarkeit werden in Abhängigkeit vom übergebenen Kontext ermittelt.
	''' </summary>
	''' <param name="iCommandContext">Commandkontext, enthält jeweils die zugrundeliegende Area sowie die 
	''' ausgewählten Elemente.</param>
	Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

		Dim lQuery As QDbQuery
		Dim lDbVariable As QDbVariable
		Dim lIndex As Integer = -1
		Dim lCommandEnabled As Boolean = True

		' The base state is set first; the branches below then override visibility and
		' enablement.
		MyBase.UpdateVisibleState(iCommandContext)

		lQuery = ApplicationData.Query

		If iCommandContext.Views Is Nothing Then

			' No selection leaves the command visible but disabled.
			SetVisibility(True, False, False)

		ElseIf iCommandContext.AreaType = QDeAreaType.QueryVariable AndAlso TypeOf iCommandContext.FirstView.ModelObject Is QDbVariable Then

			For Each lDbViewNode As QDbViewNode In iCommandContext.Views
				lDbVariable = CType(lDbViewNode.ModelObject, QDbVariable)
				lIndex = lQuery.VariableOrder.Using.IndexOf(lDbVariable)
				' If any selected variable is already last, the whole command is disabled,
				' even when other selected variables could still move.
				If lQuery.VariableOrder.Using.Count = lIndex + 1 Then
					lCommandEnabled = False
				End If
			Next

			SetVisibility(True, lCommandEnabled, False)

		Else

			SetVisibility(True, False, False)

		End If

	End Sub

End Class

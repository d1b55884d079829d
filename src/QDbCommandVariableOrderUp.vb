''' <summary>
''' Repräsentation des Bearbeitungskommandos VariableOrderUp
''' </summary>
Friend Class QDbCommandVariableOrderUp
	Inherits QDbCommandBase

	''' <summary>
	''' Definiert Standardwerte
	''' </summary>
	Protected Overrides Sub Init()

		' The text key is looked up by QDgGlobal.TextPool; the last argument is the fallback
		' text.
		Init("VariableOrderUp", QDgConstants.IconId.Up, "401", "Variable Order Up")

	End Sub

	''' <summary>
	''' Definiert Standardwerte
	''' </summary>
	''' <param name="iName">Name (interner Key)</param>
	''' <param name="iIconId">Id des Icons</param>
	''' <param name="iTextKey">Id des Textschlüssels</param>
	''' <param name="iDefaultText">Defaulttext</param>
	Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)

		MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
		' The moved variable stays selected, so the buttons are set again for its new place.
		pContextChangedForce = True

	End Sub

	''' <summary>
	''' Initialisiert neues Objekt.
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
			' Views are processed in their given order, unlike the down command. For a
			' selection listed as positions 2 and 3, 2 goes to 1 before 3 goes to 2, so
			' neighbours keep their order.
			For Each lDbViewNode As QDbViewNode In CurrentCommandContext.Views
				lDbVariable = CType(lDbViewNode.ModelObject, QDbVariable)

				lIndex = lQuery.VariableOrder.Using.IndexOf(lDbVariable)
				' Index 0 is already first and is left in place.
				If lIndex > 0 Then
					lQuery.VariableOrder.Using.IndexOf(lDbVariable) = lIndex - 1
					lDbVariable.FocusOnNextRefresh = QDeAreaType.QueryVariable
					lOrderChanged = True
				End If
			Next

			' Redisplay and the changed flag are only triggered when something moved.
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
	Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = Nothing)

		SetVisibility(True, True, iForce)

	End Sub

	''' <summary>
	''' überschreibt Funktion. Wird aufgerufen, wenn der status des commands bestimmt werden soll. Sichtbarkeit
	''' und Verfügbarkeit werden in Abhängigkeit vom übergebenen Kontext ermittelt.
	''' </summary>
	''' <param name="iCommandContext">Commandkontext, enthält jeweils die zugrundeliegende Area sowie die 
	''' ausgewählten Elemente.</param>
	Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

		MyBase.UpdateVisibleState(iCommandContext)

		Dim lQuery As QDbQuery = ApplicationData.Query
		Dim lDbVariable As QDbVariable
		Dim lCommandEnabled As Boolean = True

		If iCommandContext.Views Is Nothing Then

			SetVisibility(True, False, False)

		ElseIf iCommandContext.AreaType = QDeAreaType.QueryVariable AndAlso TypeOf iCommandContext.FirstView.ModelObject Is QDbVariable Then

			For Each lDbViewNode As QDbViewNode In iCommandContext.Views
				lDbVariable = CType(lDbViewNode.ModelObject, QDbVariable)
				' One selected variable in the first position disables the command for the
				' whole selection.
				If lQuery.VariableOrder.Using.IndexOf(lDbVariable) = 0 Then
					lCommandEnabled = False
				End If
			Next

			SetVisibility(True, lCommandEnabled, False)

		Else

			SetVisibility(True, False, False)

		End If

	End Sub

End Class

''' <summary>
''' Entfernen des Querytable-Verweises von Elementen.
'''  </summary>
Friend Class QDbCommandDereference
	Inherits QDbCommandBase

	''' <summary>
	''' Definiert Standardwerte
	''' </summary>
	Protected Overrides Sub Init()

		Init("Dereference", -1, "235", "Remove reference")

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

		pIsContextDependent = True
		' The selection now shows the local copy, so the panes are set again for it.
		pContextChangedForce = True

	End Sub

	''' <summary>
	''' Initialisiert eine neue Instanz
	''' </summary>
	''' <param name="iApplicationData">QDbApplicationData: Referenz zu den applikationsbezogenen Daten der Query</param>
	Public Sub New(ByVal iApplicationData As QDbApplicationData)

		MyBase.New(iApplicationData)

	End Sub

	''' <summary>
	''' Inintialisierung mit Instanz von QDbCommandBase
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

		Dim lReturnValue As Boolean
		Dim lSendChangedMessage As Boolean
		Dim lCellView As IQDView
		Dim lStructure As QDbStructure
		Dim lStructureCopy As QDbStructure
		Dim lCopyInfo As QDbCopyInfo

		' Without views the command returns False.
		If ViewsCount > 0 Then

			For Each lCellView In Views
				' Because this is always True, each condition below reduces to the plain type
				' test.
				lSendChangedMessage = True

				If lSendChangedMessage = TypeOf lCellView.ModelObject Is QDbStructure Then
					lStructure = CType(lCellView.ModelObject, QDbStructure)
					lCopyInfo = Nothing
					' Only reusable structures are replaced; a non-reusable structure is left
					' as it is.
					If lStructure.Reusable Then
						lCopyInfo = New QDbCopyInfo(New Hashtable)
						' Copies the structure flat with its root but without cells.
						lCopyInfo.CopyWithCells = False
						lStructureCopy = CType(lStructure.Copy(QDeMode.FlatWithRoot, lCopyInfo), QDbStructure)
						' The local copy is marked changed and its MapName is cleared, as is
						' that of every element it uses, so none keeps the reused structure's
						' names.
						lStructureCopy.Changed(False) = True
						lStructureCopy.MapName.Value = ""
						For Each lUsingElement As QDbElement In lStructureCopy.Using
							lUsingElement.MapName.Value = ""
						Next
						lReturnValue = lStructure.Exchange(lStructureCopy, lCopyInfo)
						pNewContextModel = lStructureCopy
					End If

				ElseIf lSendChangedMessage = TypeOf lCellView.ModelObject Is QDbFilter Then
					Dim lDbFilter As QDbFilter = Nothing
					Dim lDbFilterParent As QDbFilter = Nothing
					Dim lDbFilterCopy As QDbFilter = Nothing
					Dim lDbCopyInfo As QDbCopyInfo = Nothing
					Dim lWhereUsedInfo As QDcWhereUsedInfo = Nothing

					lDbFilter = CType(lCellView.ModelObject, QDbFilter)
					If lDbFilter IsNot Nothing Then
						' The copy is taken before the original is removed, so it still holds
						' the full content to merge back.
						lDbFilterCopy = CType(lDbFilter.Copy(QDeMode.FlatWithRoot, lDbCopyInfo), QDbFilter)
						' Only a filter whose parent filter belongs directly to a query is
						' dereferenced. In any other position the copy is discarded and
						' nothing changes.
						If TypeOf lDbFilter.Parent Is QDbFilter Then
							lDbFilterParent = CType(lDbFilter.Parent, QDbFilter)

							If TypeOf lDbFilterParent.Parent Is QDbQuery Then
								Dim lDbQuery As QDbQuery = CType(lDbFilterParent.Parent, QDbQuery)

								lDbFilter.Remove(New QDbDeleteInfo(QDeMode.FlatWithRoot, CurrentCommandContext.AreaType), lWhereUsedInfo)
								lDbFilterParent.MergeFilter(lDbFilterCopy)
								lDbQuery.Changed(False) = True
								lDbQuery.FocusOnNextRefresh = CurrentCommandContext.AreaType
								' Only the query's using part is redisplayed.
								lDbQuery.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
							End If
						End If
					End If
				End If
			Next
			' Any result from Exchange is overwritten; with at least one view the command
			' reports success.
			lReturnValue = True
		End If

		Return lReturnValue
	End Function

	''' <summary>
	''' übernimmt den Aktivierungszustand des Kommandos sowie dessen Eigenschaft vom übergebenen Command-Context sofern 
	''' der Command dafür Empfänglich ist (interpretiertContextAbh = true)
	''' </summary>
	''' <param name="iCommandContext">Der Command-Context</param>
	Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
		Dim lElementUsed As Boolean = False

		' Only the single current view is checked. The command is visible just for a filter or
		' a structure, and enablement is only computed while visible.
		If iCommandContext.View IsNot Nothing Then
			lElementUsed = TypeOf iCommandContext.View.ModelObject Is QDbFilter OrElse _
					TypeOf iCommandContext.View.ModelObject Is QDbStructure
		End If

		Visible = lElementUsed
		If Visible Then
			CommandAllowed(iCommandContext)
		End If
	End Sub


End Class

Option Strict On
Option Explicit On

Imports QDcFieldContainer = com.sap.bi.et.Communication.RZX0

''' <summary>
''' Class for an area containing normal cells.
''' </summary>
Partial Friend Class QDbAreaCellNormal
	Inherits QDbAreaCell
	Private Sub Init()
		BeginInit()
		AreaType = QDeAreaType.CellNormal
		' The area type is set inside BeginInit and EndInit, like the base initialization.
		Text.Value = QDgGlobal.TextPool("004", "Cells")
		EndInit()
	End Sub
	''' <summary>Creates a new area with cell elements.</summary>
	Public Sub New(ByVal iParentSheet As QDbSheet)
		MyBase.New(iParentSheet)
		Init()
	End Sub
	''' <summary>Reads an existing area with cells from a communication table.</summary>
	Public Sub New(ByVal iParentSheet As QDbSheet, ByVal iUid As String)
		MyBase.New(iParentSheet, iUid)
		Init()
	End Sub

	''' <summary>
	''' Handles difference in fields used for communication table concerning area type.
	''' </summary>
	''' <remarks>
	''' Normal cells and help cells were earlier stored into the same area
	''' that was called "cells".<br/>
	''' Also normal cells were stored on the same field for an external cell
	''' this was the start column for normal cells in this case it was a non
	''' filled value.<br/>
	''' So, when reading the area type for an external cell an artificial area
	''' type is generated.
	''' </remarks>
	Friend Overrides Sub FromTable(ByVal isEltXRef As QDcFieldContainer.RSZ_X_ELTXREF, ByVal iElements As QDcElement)
		' This details take care only for area type frequently created from old blueprints
		Dim lElement As QDbElement = iElements.Item(isEltXRef.TELTUID)
		' Only non-external cells are read here. External cells are left to the help cell
		' area. The area type is overwritten with CellNormal after base reading.
		If TypeOf lElement Is IQDCell AndAlso CType(lElement, IQDCell).CellType <> QDeCellType.External Then
			MyBase.FromTable(isEltXRef, iElements)
			lElement.AreaType = QDeAreaType.CellNormal
		End If
	End Sub
	Public Overrides Function ToDisplayDetail( _
			ByVal cView As IQDView, _
			ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

		' Preparation: 
		ToDisplayDetail = QDeToDisplayResult.Dispose

		' The result defaults to Dispose. It stays Dispose when cView is not a root view.
		If QDgGlobal.AreaChecks.AreaIsCell(iDisplayContext) Then

			' Cells are normally inside of separate root views: 
			If TypeOf cView Is QDbViewCellRoot Then

				Dim lStructureColumn As QDbStructure
				Dim lStructureRow As QDbStructure

				With CType(cView, QDbViewCellRoot)

					' Clear old cells
					If .Cells IsNot Nothing Then
						' Old cells are cleared so that a repeated display does not duplicate
						' them.
						.Cells.Clear()
					End If

					' Old base view was contained in host view  until V7.10 and is used in special area type QDeAreaType.CellExternal
					' Then host view is a sheet view normally.
					' For unknown reasons new area type QDeAreaType.CellNormal is used for each single normal cell which is transferred
					' Then host view is a root view normally.
					' That is processed with special code.
					cView.Add(CreateBaseCell, -1)

					' Only a sheet with exactly two structures is displayed in full. Otherwise
					' the base cell is already added and the result stays Dispose.
					If pParentSheet.StructureCount = 2 Then
						lStructureColumn = pParentSheet.StructureColumn
						' The row structure is whichever structure is not the column
						' structure.
						lStructureRow = pParentSheet.OtherStructure(lStructureColumn)
					Else
						Exit Function
					End If

					' Transfer modification data into context: 
					iDisplayContext.ColumnStructure = lStructureColumn

					' Process: 
					ToDisplayDetail = CType(lStructureColumn, QDbElement).ToDisplayDetail(cView, iDisplayContext)
					' The chain stops at the first result other than Display, and that result
					' is returned.
					If ToDisplayDetail = QDeToDisplayResult.Display Then
						ToDisplayDetail = CType(lStructureRow, QDbElement).ToDisplayDetail(cView, iDisplayContext)
					End If
					If ToDisplayDetail = QDeToDisplayResult.Display Then
						ToDisplayDetail = [Using].ToDisplay(cView, iDisplayContext)
					End If

					If ToDisplayDetail = QDeToDisplayResult.Display Then

						' Assign events to the view: 
						.RegisterModelObjectEvents(Me, True)
						' Events are registered for the area and both structures, so a change
						' in any of them reaches this view.
						.RegisterModelObjectEvents(lStructureColumn, True)
						.RegisterModelObjectEvents(lStructureRow, True)

						' Set row and column model from associated structures
						.RowModel = lStructureRow.Using.Count
						' The model size is taken from member counts. For example, 3 row
						' members and 4 column members give RowModel 3 and ColumnModel 4.
						.ColumnModel = lStructureColumn.Using.Count
					End If

				End With

			End If

		Else
			ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
		End If

	End Function
	''' <summary>
	''' Overrides method <c>QDbElement.CommandAllowed</c>.
	''' </summary>
	Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)

		' Check specific commands: 
		Select Case iCommand.Name
			' References are allowed for normal cells. The help cell area refuses them.
			Case "NewReference"
				' Enable reference if no referenced object exists: 
				ToCommandAllowed(True, cResult)
		End Select

		' Call default processing in the base (super) class: 
		MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

	End Sub
End Class

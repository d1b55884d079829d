Option Strict On
Option Explicit On

Imports QDcFieldContainer = com.sap.bi.et.Communication.RZX0

''' <summary>
''' Class for an area containing help cells.
''' </summary>
Partial Friend Class QDbAreaCellExternal
	Inherits QDbAreaCell
	Private Sub Init()
		BeginInit()
		AreaType = QDeAreaType.CellExternal
		Text.Value = QDgGlobal.TextPool("245", "Help cells")
		EndInit()
	End Sub
	''' <summary>Creates a new area with external cell elements.</summary>
	Public Sub New(ByVal iParentSheet As QDbSheet)
		MyBase.new(iParentSheet)
		Init()
	End Sub
	''' <summary>Reads an existing area with external cells from a communication table.</summary>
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
		' Only external cells are read here, and their area type is overwritten with
		' CellExternal.
		If TypeOf lElement Is IQDCell AndAlso CType(lElement, IQDCell).CellType = QDeCellType.External Then
			MyBase.FromTable(isEltXRef, iElements)
			lElement.AreaType = QDeAreaType.CellExternal
		End If
	End Sub

	Public Overrides Function ToDisplayDetail( _
			ByVal cView As IQDView, _
			ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

		' Preparation: 

		If QDgGlobal.AreaChecks.AreaIsCell(iDisplayContext) Then

			' Help cells are displayed only when the sheet has exactly two structures.
			If pParentSheet.StructureCount = 2 AndAlso TypeOf cView Is QDbViewCellRoot Then
				' Like the normal cell area, this area checks the view type above, so the
				' CType always succeeds here.
				Dim lViewCellRoot As QDbViewCellRoot = CType(cView, QDbViewCellRoot)

				' Clear old cells
				If lViewCellRoot.Cells IsNot Nothing Then
					' Old cells are cleared so that a repeated display does not duplicate
					' them.
					lViewCellRoot.Cells.Clear()
				End If

				' Old base view was contained in host view  until V7.10 and is used in special area type QDeAreaType.CellExternal
				' Then host view is a sheet view normally.
				' For unknown reasons new area type QDeAreaType.CellNormal is used for each single normal cell which is transferred
				' Then host view is a root view normally.
				' That is processed with special code.
				cView.Add(CreateBaseCell, -1)

				' Use 
				ToDisplayDetail = [Using].ToDisplay(cView, iDisplayContext)
				If ToDisplayDetail = QDeToDisplayResult.Display Then
					' Help cells use RowModel 0 and one more column than entries. For example,
					' 5 help cells give ColumnModel 6.
					lViewCellRoot.RowModel = 0
					lViewCellRoot.ColumnModel = [Using].Count + 1
				End If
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
			' Help cells never accept a reference. This is the opposite of the normal cell
			' area.
			Case "NewReference"
				' No reference allowed: 
				ToCommandAllowed(False, cResult)
		End Select

		' Call default processing in the base (super) class: 
		MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

	End Sub
End Class

Option Strict On
Option Explicit On

Imports QDcFieldContainer = com.sap.bi.et.Communication.RZX0

''' <summary>
''' Generic class for an area containing cells.
''' </summary>
Friend MustInherit Class QDbAreaCell
	Inherits QDbArea

	Protected pParentSheet As QDbSheet

	Private Sub Init(ByVal iParentSheet As QDbSheet)
		' Initialization is bracketed by BeginInit and EndInit.
		BeginInit()
		pParentSheet = iParentSheet
		pIconId = QDgConstants.IconId.Cells
		' One handler serves add and remove on both the row and column collections of the
		' parent sheet. While subscribed, the sheet's collections keep this area reachable.
		AddHandler iParentSheet.Rows.ElementAdd, New QDbElement.ElementAddEventHandler(AddressOf Me.ElementAddRemoveHandler)
		AddHandler iParentSheet.Rows.ElementRemove, New QDbElement.ElementRemoveEventHandler(AddressOf Me.ElementAddRemoveHandler)
		AddHandler iParentSheet.Columns.ElementAdd, New QDbElement.ElementAddEventHandler(AddressOf Me.ElementAddRemoveHandler)
		AddHandler iParentSheet.Columns.ElementRemove, New QDbElement.ElementRemoveEventHandler(AddressOf Me.ElementAddRemoveHandler)
		EndInit()
	End Sub
	''' <summary>Creates a new area with cell elements.</summary>
	Public Sub New(ByVal iParentSheet As QDbSheet)
		MyBase.New()
		Init(iParentSheet)
	End Sub
	''' <summary>Reads an existing area with cells from a communication table.</summary>
	Public Sub New(ByVal iParentSheet As QDbSheet, ByVal iUid As String)
		MyBase.New(iUid)
		Init(iParentSheet)
	End Sub
	''' <summary>
	''' Handles change of structure thus elements in structure changed.
	''' </summary>
	Private Sub ElementAddRemoveHandler(ByVal iSender As QDbElement, _
			ByVal iEventArgs As QDaElementEventArgs)
		' Only added or removed structures trigger a redisplay. Other elements are ignored.
		If TypeOf iEventArgs.Element Is QDbStructure Then
			OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
		End If
	End Sub
	''' <summary>
	'''  Overrides method <c>QDbElement.ToTable</c>. This method does nothing as
	'''  <see cref="QDbSheet.ToTable(QDbCopyInfo, Integer)">QDbSheet.ToTable</see> handles area data in a special
	'''  way.
	''' </summary>
	Protected Overrides Function ToTable(ByVal itEltXRef As QDcFieldContainer.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
		' Writes nothing and returns False, because the sheet writes area data itself.
		Return False
	End Function
	''' <summary>
	'''  An area wraps the <c>QDbElement.ToTable</c> method thus text from area is
	'''  not generated in a table. Therefore,
	'''  <see cref="QDbSheet.ToTable(QDbCopyInfo, Integer)">QDbSheet.ToTable</see> generates this text.
	'''  <br/>
	'''  Overridden method <c>QDbElement.ToTable</c>.
	''' </summary>
	Protected Friend Overrides Overloads Function ToTable(ByVal iSource As QDbElement, ByRef cPosition As Integer, ByVal itEltXRef As QDcFieldContainer.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
		' Returns True whatever the base call does.
		MyBase.ToTable(iSource, cPosition, itEltXRef, iToTableInfo)
		Return True
	End Function

	''' <summary>
	''' Overrides method <c>QDbElement.ToDisplay(iAreaType)</c>.
	''' </summary>
	Public Overrides Overloads Function ToDisplay( _
			Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As IQDView

		' Preparation: 
		Dim lDisplayContext As New QDbDisplayContext(AreaType)

		' Create a new root view: 
		Dim lViewCellRoot As IQDView = _
				QDbViewCellRoot.Create(lDisplayContext, ViewPoolId(lDisplayContext))

		' Process required display adjustments in the new root view: 
		ToDisplay(lViewCellRoot, lDisplayContext)

		' Return result: 
		Return lViewCellRoot

	End Function

	''' <summary>
	''' When refreshing the display in LFixCells then there are three areas for one cell.
	''' <br/>
	''' The reason is in returning to standard with any refresh of rows and columns.<br/>
	''' We create always three cell areas because for fast returning to standard.<br/>
	''' Each area contains a transparent element for displaying header and footer structure.
	''' </summary>
	Protected Function CreateBaseCell() As QDbViewCell

		' Preparation:
		Dim lDisplayContext As New QDbDisplayContext(AreaType)

		' Create a new cell view: 
		Dim lViewCell As QDbViewCell = CType(ToDisplayViewGet(lDisplayContext, _
				"_Base"), QDbViewCell)

		' This view is used for covering areas: 
		lViewCell.RowModel = 0
		' A base cell has RowModel and ColumnModel both 0. ContextMenu treats such a cell as
		' empty and shows no menu.
		lViewCell.ColumnModel = 0
		lViewCell.Bold = True

		' Enter or enroll icon id and generated text for area if necessary: 
		lViewCell.IconId = IconId
		' The base cell shows the area's icon and resolved text.
		lViewCell.Text = Text.ValueResolved

		' Forbid refresh by area attributes 
		lViewCell.SuppressRefresh = True

		' Return result: 
		CreateBaseCell = lViewCell

	End Function
	Public Overrides Sub ContextMenu( _
			ByVal iCommandContext As QDbCommandContext, _
			ByRef cPopupMenu As QDePopupMenu)
		' Preparation: 
		MyBase.ContextMenu(iCommandContext, cPopupMenu)

		' Additionally show "CellNew" popup menu entry here: 
		cPopupMenu = cPopupMenu Or QDePopupMenu.CellNew

		' If cell empty then remove context menu popup: 
		If TypeOf iCommandContext.FirstView Is QDbViewCell Then
			With CType(iCommandContext.FirstView, QDbViewCell)
				If .RowModel = 0 AndAlso .ColumnModel = 0 Then
					' This check runs after CellNew is added, so an empty cell ends with no
					' menu at all.
					cPopupMenu = QDePopupMenu.Nil
				End If
			End With
		End If

		' If FormulaOperands area then allow paste from this area into other
		If iCommandContext.AreaType = QDeAreaType.FormulaOperands AndAlso _
				Not TypeOf Me Is QDbAreaCellExternal Then
			' In the FormulaOperands area, only help cell areas keep their menu.
			cPopupMenu = QDePopupMenu.Nil
		End If

	End Sub
	''' <summary>
	''' Overrides method <c>QDbElement.CommandAllowed</c>.
	''' </summary>
	Public Overrides Sub CommandAllowed( _
			ByVal iCommand As QDbCommandBase, _
			ByVal iCommandContext As QDbCommandContext, _
			ByRef cResult As QDeCommandAllowed)

		' Check specific commands: 
		Select Case iCommand.Name
			' Both commands are enabled first. The base processing that follows can still
			' change cResult.
			Case "NewSelection"
				' Enable selection if internal cell or source cell is empty 
				ToCommandAllowed(True, cResult)
			Case "NewFormula"
				' Enable formula if internal cell or source cell is empty 
				ToCommandAllowed(True, cResult)
		End Select

		' Call default processing in the base (super) class: 
		MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

	End Sub
	Public Overrides Function PasteAllowed(cPasteInfo As QDbPasteInfo) As QDeRelativePositions

		Dim lPasteAllowed As Boolean = True

		If cPasteInfo.SourceAvailable AndAlso cPasteInfo.SourceIsCell Then
			' Allow replace for cells
			PasteAllowed = QDeRelativePositions.OnAndBelow
			lPasteAllowed = False
		End If

		' Default processing:
		If lPasteAllowed Then
			PasteAllowed = MyBase.PasteAllowed(cPasteInfo)
		End If
	End Function
	''' <summary>
	''' Execute a drop or cut and paste for cell area
	''' </summary>
	Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
		' Preparation:
		Dim lSuccess As Boolean = True

		' The requested position must be one of the allowed position flags. A bitwise result
		' of 0 skips the move or copy.
		If (PasteAllowed(iPasteInfo) And iRelativePosition) <> 0 Then

			Dim lSourceCell As IQDCell = CType(iPasteInfo.Source, IQDCell)

			' Default processing:
			Dim lElement As QDbElement
			lElement = CType(lSourceCell, QDbElement)

			' Move the cell: (remove from source area)
			If iPasteInfo.IsCut Then
				'--- Cell may only belong to area with cell elements
				Dim lSourceArea As QDbAreaCell = CType(lElement.ParentArea(iPasteInfo.SourceAreaType), QDbAreaCell)
				' On cut, the source area must be an area with cells, or the CType throws
				' InvalidCastException. The cell is removed there and that area redisplayed.
				lSourceArea.UsingRemove(lElement)
				lSourceArea.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
			Else
				' Drop a copy of the cell:
				lSourceCell = CType(lElement.Copy(QDeMode.CellExtBelow, Nothing), IQDCell)
				' On copy, the new cell replaces the source, so the original stays in its
				' area.
				lElement = CType(lSourceCell, QDbElement)
			End If

			' Get target view coordinates:
			Dim lTargetView As QDbViewCellRoot = CType(iPasteInfo.TargetView, QDbViewCellRoot)

			' Assign the coordinates to the MDRTC cell:
			lSourceCell.Coordinate1 = lTargetView.RowSource
			lSourceCell.Coordinate2 = lTargetView.ColumnSource

			' Set the new area type of the cell element:
			lElement.FocusOnNextRefresh = iPasteInfo.TargetAreaType

			' Add element to the area with cell elements:
			UsingAdd(lElement)

			' The cell is added to this area before the redisplay, so the new view includes
			' it.
			OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
		End If

		' Default processing:
		If lSuccess Then
			Paste = MyBase.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
		End If

	End Function
End Class

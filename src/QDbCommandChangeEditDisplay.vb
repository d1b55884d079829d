' Switches the selected elements between display and edit access. ExecuteCommand sorts each
' selected element into one of three groups. Elements that may be changed and have unsaved changes
' are saved after the user confirms. Those elements and the unchanged editable ones are then
' released to display access, and all other elements request edit access. UpdateVisibleState reads
' the command's custom context and marks the command as checked when a selected element already
' has change granted.
Imports System.Windows.Forms
Imports System.IO
Imports com.sap.bi.et.common.appl

''' <summary>
''' Wechseln vom Edit-Mode in der Anzeige (Grid oder Detail) in den Display-Mode und umgekehrt. 
''' </summary>
Friend Class QDbCommandChangeEditDisplay
	Inherits QDbCommandSaveElement

	''' <summary>
	''' Setzt die grundsätzlichen Eigenschaften des Commands
	''' </summary>
	Protected Overrides Sub Init()

		Init("ChangeEditDisplay", QDgConstants.IconId.EditChange, "ZZA", "Edit/Display")
	End Sub

	''' <summary>
	''' Initialisierung 
	''' </summary>
	''' <param name="iName">String : Command-Name</param>
	''' <param name="iIconId">Integer : Id des Command-Icons</param>
	''' <param name="iTextKey">String : Id des Command-Textes</param>
	''' <param name="iDefaultText">String : Commandtext</param>
	Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
		MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
		' These flags make the command depend on the selection, leave it out of undo, and make
		' UpdateVisibleState read the custom command context instead of the one passed in.
		pIsContextDependent = True
		pIsUndoable = False
		pContextChangedForce = True
		pIsCustomCommandContext = True
		pForceOldCommandContext = True
	End Sub

	''' <summary>
	''' Initialisierung 
	''' </summary>
	''' <param name="iApplicationData">QDbApplication : Referenz zu den applikationsbezogenen Daten der Query</param>
	Public Sub New(ByVal iApplicationData As QDbApplicationData)
		MyBase.New(iApplicationData)
	End Sub

	''' <summary>
	''' Initialisierung 
	''' </summary>
	''' <param name="iCommand">QDbCommandBase : Referenz auf einen Command</param>
	Public Sub New(ByVal iCommand As QDbCommandBase)
		MyBase.New(iCommand)
	End Sub

	''' <summary>
	''' ausführen des Commandos 
	''' </summary>
	''' <returns>Boolean : Rückgabe ob erfolgreich gelaufen</returns>
	Protected Overrides Function ExecuteCommand() As Boolean
		Dim lReturnValue As Boolean = True
		Dim lSave As Boolean = False
		Dim lView As IQDView = Nothing
		Dim lEnableFailure As Boolean = False
		Dim lDbElement As QDbElement = Nothing
		' The three collections decide the action for each element: request edit, release to
		' display, or save first and then release.
		Dim lDisplayElements As QDcElement = New QDcElement(QDgGlobal.DisplayClassAndMethod() + "- elements that change from display to edit")
		Dim lEditElements As QDcElement = New QDcElement(QDgGlobal.DisplayClassAndMethod() + "- elements that change from edit to display")
		Dim lEditChangedElements As QDcElement = New QDcElement(QDgGlobal.DisplayClassAndMethod() + "- elements that change from edit to display with save")
		Dim lStringWriter As StringWriter = New StringWriter()

		' Without views nothing changes and True is returned.
		If HasViews Then
			For Each lView In Views
				lDbElement = CType(lView.ModelObject, QDbElement)

				' Elements with change granted are returned to display, split by whether they hold
				' unsaved changes; all others are switched to edit.
				If lDbElement.IsChangeGranted Then
					If lDbElement.Changed(False) Then
						lEditChangedElements.Add(lDbElement, False)
					Else
						lEditElements.Add(lDbElement, False)
					End If

				Else
					lDisplayElements.Add(lDbElement, False)
				End If
			Next

			' The unsaved elements are listed one per line, by object name and resolved text, in a
			' confirmation box.
			If lEditChangedElements.Count > 0 Then

				lStringWriter.WriteLine(QDgGlobal.TextPool("ZVB", "Following elements were changed and not saved:"))

				For Each lDbElement In lEditChangedElements
					lStringWriter.WriteLine("  - {0} {1}", lDbElement.Description(QDeDescriptionType.ObjectName), lDbElement.Text.ValueResolvedPlain)
				Next

				Dim lResult As DialogResult = QDgGlobal.MessageBox(lStringWriter.ToString, QDgGlobal.TextPool("ZZQ", "Prevent data loss"), MessageBoxButtons.OKCancel, _
						MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)

				' On Cancel the changed elements keep edit access and stay unsaved, while the
				' other two groups are still switched below.
				If lResult = DialogResult.OK Then
					For Each lDbElement In lEditChangedElements.ToArray
						' Reusable elements that already exist are saved in place; a failed save
						' skips the release and makes the result False.
						If lDbElement.Reusable AndAlso Not lDbElement.IsNew Then
							lSave = Save(lDbElement, True)
							If lSave Then
								lEnableFailure = lDbElement.ReleaseAccessLevel(QDeAccess.Display)
							Else
								lEnableFailure = False
							End If
							' The result acts as an AND: True with True stays True, True with
							' False gives False, and once False it stays False.
							lReturnValue = If(lReturnValue, lEnableFailure, False)
						Else
							' Other elements are handed to the SaveAs command, run with a context
							' that holds only this element's display view in the current area
							' type.
							Dim lCommand As New QDbCommandSaveAsElement(Me)
							Dim lOldCommandContext As QDbCommandContext = Nothing
							Dim lView2 As QDcView = New QDcView(QDgGlobal.DisplayClassAndMethod())
							lView = lDbElement.ToDisplay(QDeAreaType.Nil)
							lView2.Add(lView, False)
							lOldCommandContext = New QDbCommandContext(CurrentCommandContext.AreaType, lView2)
							lCommand.SetCommandContext(lOldCommandContext)

							If lCommand.Execute Then
								lEnableFailure = lDbElement.ReleaseAccessLevel(QDeAccess.Display)
							Else
								lEnableFailure = False
							End If

							lReturnValue = If(lReturnValue, lEnableFailure, False)
						End If
					Next
				End If
			End If

			' These access changes run whether or not the save dialog was confirmed.
			For Each lDbElement In lEditElements
				lEnableFailure = lDbElement.ReleaseAccessLevel(QDeAccess.Display)
				lReturnValue = If(lReturnValue, lEnableFailure, False)
			Next

			For Each lDbElement In lDisplayElements
				lEnableFailure = lDbElement.RequestAccessLevel(QDeAccess.Edit)
				lReturnValue = If(lReturnValue, lEnableFailure, False)
			Next
		End If

		Return lReturnValue
	End Function


	''' <summary>
	''' Überschreibt die Funktion der Base-Class. Überprüft dass auch alle Elemente alle changeable
	''' sind sonst kann das Command auch nicht ausgelöst werden. 
	''' </summary>
	''' <param name="iCommandContext">QDbCommandContext : der Context der Commands </param>
	Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
		Dim lView As IQDView
		Dim lDbElement As QDbElement
		Dim ldElementChangeable As Boolean = False
		Dim lCurrentCommandContext As QDbCommandContext = iCommandContext

		' Init sets IsCustomCommandContext to True, so the custom context replaces the passed one.
		If IsCustomCommandContext Then
			lCurrentCommandContext = pCustomCommandContext
		End If

		CommandAllowed(lCurrentCommandContext)

		If lCurrentCommandContext.HasViews Then
			For Each lView In lCurrentCommandContext.Views
				If TypeOf (lView.ModelObject) Is QDbElement Then
					lDbElement = CType(lView.ModelObject, QDbElement)

					' A query disables the command when B4HanaMode returns 0, but only if it is
					' reached before the loop stops at the first element with change granted.
					If TypeOf (lDbElement) Is QDbQuery AndAlso Enabled AndAlso QDgCapabilities.B4HanaMode() = 0 Then
						Enabled = False
					End If

					ldElementChangeable = lDbElement.IsChangeGranted
					If ldElementChangeable Then
						Exit For
					End If
				End If
			Next
		End If

		' Checked is True when any selected model element has change granted and the command stays
		' enabled.
		Checked = ldElementChangeable AndAlso Enabled
	End Sub
End Class

Imports System.Reflection
Imports System.Windows.Forms
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Section B, building the query: each command runs on the nodes of the main window's panes as the
' context menus and the drag handlers give it, and the panes show the change.
Public Class BuildingTests

  Private Const cSampleQuery As String = "SALES01_Q001"

  ''' <summary>Answers No to the "save changes first?" box while the current query is dropped, so tests leave nothing changed behind.</summary>
  Friend Shared Sub Discard(ByVal iApplication As QDbApplicationData)
    ' The handler runs on Windows Forms timer ticks, which come through the message loop. The
    ' modal box shown inside PreventDataLoss runs its own loop, so the ticks still fire and can
    ' answer the box while the call below is blocked. 50 ms is how often the open forms are
    ' checked.
    Dim lTimer As New Timer With {.Interval = 50}
    ' Each tick looks for a visible QDfMessageBox and clicks the first button, at any depth, whose
    ' DialogResult is No. Return ends the tick right after that click, so at most one box is
    ' answered per tick and a later box waits for the next tick. A box without a No button is left
    ' open.
    AddHandler lTimer.Tick,
      Sub()
        For Each lForm As Form In Application.OpenForms
          If TypeOf lForm Is QDfMessageBox AndAlso lForm.Visible Then
            For Each lButton As Button In AllButtons(lForm)
              If lButton.DialogResult = DialogResult.No Then lButton.PerformClick() : Return
            Next
          End If
        Next
      End Sub
    ' The timer has to start before PreventDataLoss, because that call does not return while its
    ' box is open.
    lTimer.Start()
    Try
      ' After this call the application holds QDbQuery.Empty as its query, as the last test
      ' asserts. A changed query's prompt is answered No, so nothing is written to the store.
      iApplication.PreventDataLoss()
    Finally
      ' The timer is disposed in Finally, even when PreventDataLoss throws, so it cannot click No
      ' in a box that a later test opens.
      lTimer.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Walks the control tree depth first and yields buttons inside nested containers as well as
  ''' direct children. A form whose No button sits in a panel is still found.
  ''' </summary>
  Private Shared Iterator Function AllButtons(ByVal iParent As Control) As IEnumerable(Of Button)
    For Each lChild As Control In iParent.Controls
      If TypeOf lChild Is Button Then Yield CType(lChild, Button)
      For Each lButton As Button In AllButtons(lChild)
        Yield lButton
      Next
    Next
  End Function

  ''' <summary>The started designer with the sample query freshly loaded.</summary>
  Private Shared Function SampleQuery() As QDbApplicationData
    Return Designer.Start()
  End Function

  ''' <summary>
  ''' Depth-first, pre-order search that returns the first node whose Text matches and, if iType is
  ''' given, whose ModelObject is of that type; Nothing if none does. The type filter tells apart
  ''' nodes with the same label. For example, "Customer" is a QDbCharacteristic in the InfoProvider
  ''' tree but a QDbDrilldown once it is dropped into the rows.
  ''' </summary>
  Friend Shared Function Find(ByVal iNode As QDbViewNode, ByVal iText As String, Optional ByVal iType As Type = Nothing) As QDbViewNode
    If iNode.Text = iText AndAlso (iType Is Nothing OrElse iType.IsInstanceOfType(iNode.ModelObject)) Then Return iNode
    For Each lChild As QDbViewNode In iNode.Nodes
      Dim lFound As QDbViewNode = Find(lChild, iText, iType)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Commands take their views as a QDcView collection, so a single selected node is wrapped in
  ''' one, as a context menu passes its selection.
  ''' </summary>
  Private Shared Function Views(ByVal iView As IQDView) As QDcView
    Dim lViews As New QDcView("BuildingTests")
    lViews.Add(iView, False)
    Return lViews
  End Function

  ''' <summary>Runs the command on one node as its context menu does.</summary>
  Private Shared Function Run(ByVal iApplication As QDbApplicationData, ByVal iName As String, ByVal iTree As QDuHeaderTree, ByVal iView As IQDView) As QDbCommandBase
    ' CommandGet builds the command for the tree's area type and the one view, and
    ' DoExecuteCommand runs it. The command is returned so the caller can read ExecutionResult.
    Dim lCommand As QDbCommandBase = iApplication.MainCommandManager.CommandGet(iName, New QDbCommandContext(iTree.DisplayContext.AreaType, Views(iView)))
    iApplication.MainCommandManager.DoExecuteCommand(lCommand)
    Return lCommand
  End Function

  Private Shared Sub Raise(ByVal iTree As QDuHeaderTree, ByVal iEvent As String, ByVal iE As QDaDragDropEventArgs)
    ' iEvent must name a non-public instance method of QDuHeaderTree that takes the event args.
    ' Otherwise GetMethod yields Nothing and the Invoke call throws.
    GetType(QDuHeaderTree).GetMethod(iEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iTree, New Object() {iE})
  End Sub

  ''' <summary>The tree's drag events as a mouse drag raises them (Ctrl held: key state 9); returns the positions offered over the target.</summary>
  Private Shared Function Drag(ByVal iSource As QDuHeaderTree, ByVal iNode As QDbViewNode, ByVal iTarget As QDuHeaderTree, ByVal iOnto As QDbViewNode, ByVal iCtrl As Boolean) As QDeRelativePositions
    ' The sequence a mouse drag produces: ItemDrag on the source with the dragged node, then
    ' DragOver and DragDrop on the target.
    Raise(iSource, "OnItemDrag", New QDaDragDropEventArgs(Views(iNode), MouseButtons.Left))
    Dim lOver As New QDaDragDropEventArgs(iOnto)
    ' Uses the standard drag key-state bits: 1 is the left mouse button and 8 is Ctrl, so 9 is a
    ' left drag with Ctrl held.
    lOver.KeyState = If(iCtrl, 9, 1)
    Raise(iTarget, "OnItemDragOver", lOver)
    ' The target's DragOver handler fills in AllowedDropPositions.
    Dim lPosition As QDeRelativePositions = lOver.AllowedDropPositions
    ' If the offered flags include OnItem (and are not just Delete), only OnItem is used for the
    ' drop. For example, an offer of OnItem combined with another position drops OnItem. Any other
    ' offer, Delete included, is passed on as it is.
    If lPosition <> QDeRelativePositions.Delete AndAlso (lPosition And QDeRelativePositions.OnItem) = QDeRelativePositions.OnItem Then lPosition = QDeRelativePositions.OnItem
    ' Nil means the target refused, so no drop is raised. If DragOver named an AlternateTarget,
    ' the drop goes there instead of iOnto.
    If lPosition <> QDeRelativePositions.Nil Then Raise(iTarget, "OnItemDragDrop", New QDaDragDropEventArgs(If(lOver.AlternateTarget, iOnto), lPosition))
    ' Returns the offer before it was narrowed to OnItem, so a test can check for Delete.
    Return lOver.AllowedDropPositions
  End Function

  <Fact>
  Public Sub DragAddsFromTheInfoProviderCopiesWithCtrlAndRemovesOnTheInfoProvider()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lMain As QDfMain = lApplication.MainWindow
    Dim lRows As QDuHeaderTree = lMain.oQueryView.oRows
    Dim lStatic As QDuHeaderTree = lMain.oFilter.LeftTree
    Try
      ' Dragging a characteristic from the InfoProvider into the rows without Ctrl adds it as a
      ' drilldown.
      Drag(lMain.oInfoProvider, Find(lMain.oInfoProvider.Root, "Customer", GetType(QDbCharacteristic)), lRows, lRows.Root, False)
      Assert.NotNull(Find(lRows.Root, "Customer", GetType(QDbDrilldown)))

      ' With Ctrl held, Region is copied into the filter, and the two asserts below check that it
      ' stays in the rows too.
      Drag(lRows, Find(lRows.Root, "Region"), lStatic, lStatic.Root, True)
      Assert.NotNull(Find(lStatic.Root, "Region", GetType(QDbDrilldown)))
      Assert.NotNull(Find(lRows.Root, "Region"))

      ' Dropping onto the InfoProvider is offered as Delete and removes Region from the rows.
      Assert.Equal(QDeRelativePositions.Delete, Drag(lRows, Find(lRows.Root, "Region"), lMain.oInfoProvider, lMain.oInfoProvider.Root, False))
      Assert.Null(Find(lRows.Root, "Region"))
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub NewStructureAddsAStructureToTheRows()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lRows As QDuHeaderTree = lApplication.MainWindow.oQueryView.oRows
    Try
      Assert.True(Run(lApplication, "NewStructure", lRows, lRows.Root).ExecutionResult)
      ' The new structure takes the first place in the rows.
      Assert.IsType(Of QDbStructure)(lApplication.Query.Sheet.Rows.Using(0))
      Assert.NotNull(Find(lRows.Root, "Structure", GetType(QDbStructure)))
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Theory>
  <InlineData("NewSelection", GetType(QDbStructureMemberSelection))>
  <InlineData("NewFormula", GetType(QDbStructureMemberFormula))>
  Public Sub NewMemberOnAStructureMemberIsAddedToItsStructure(ByVal iCommand As String, ByVal iType As Type)
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lStructure As QDbStructure = CType(lApplication.Query.Sheet.Columns.Using(0), QDbStructure)
    Try
      Dim lQuantity As QDbViewNode = Find(lColumns.Root, "Quantity")
      Assert.True(Run(lApplication, iCommand, lColumns, lQuantity).ExecutionResult)
      ' Five is the four members of Key Figures (Sales Amount, Quantity, Sales Amount Europe,
      ' Average Price) plus the new one.
      Assert.Equal(5, lStructure.Using.Count)
      ' The new member sits right after the node the command ran on. Quantity is at index 1, so
      ' the new member is at index 2.
      Dim lNew As QDbElement = lStructure.Using(lStructure.UsingIndexOf(CType(lQuantity.ModelObject, QDbElement)) + 1)
      Assert.IsType(iType, lNew)
      Assert.NotNull(Find(lColumns.Root, lNew.Text.ValueResolvedPlain(), iType))
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub NewFormulaOnAStructureSelectsTheNewFormulaInTheTree()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Try
      Assert.True(Run(lApplication, "NewFormula", lColumns, Find(lColumns.Root, "Key Figures")).ExecutionResult)
      ' The command manager's current context points at the created formula, and the tree's
      ' selection must hold exactly that one node.
      Dim lNew As Object = lApplication.MainCommandManager.CurrentCommandContext.FirstView.ModelObject
      Assert.IsType(Of QDbStructureMemberFormula)(lNew)
      Assert.Same(lNew, CType(Assert.Single(lColumns.SelectedViews), QDbViewNode).ModelObject)
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub CreateInverseFormulasGivesAnInputReadyFormulaItsInverse()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lStructure As QDbStructure = CType(lApplication.Query.Sheet.Columns.Using(0), QDbStructure)
    Dim lFormula As QDbStructureMemberFormula = CType(Find(lColumns.Root, "Average Price").ModelObject, QDbStructureMemberFormula)
    Try
      ' The formula and both operands of its first line are set to input mode "U", the state in
      ' which the command is run here.
      lFormula.InputMode.Value = "U"
      CType(lFormula.FormulaLines(0).Operand1, QDbElement).InputMode.Value = "U"
      CType(lFormula.FormulaLines(0).Operand2, QDbElement).InputMode.Value = "U"
      Assert.True(Run(lApplication, "CreateInverseFormulas", lColumns, Find(lColumns.Root, "Average Price")).ExecutionResult)
      ' Group holds the created inverse formulas, two in this case.
      Assert.Equal(2, lFormula.Group.Count)

      ' The Up button of the member's property page moves the second inverse first.
      Dim lSecond As QDbElement = lFormula.Group(1)
      ' The Up command needs a context in the FormulaGroup area with the inverse's display for
      ' that area, which is what the member's property page supplies.
      Dim lUp As QDbCommandBase = lApplication.MainCommandManager.CommandGet("InverseFormulaUp", New QDbCommandContext(QDeAreaType.FormulaGroup, Views(lSecond.ToDisplay(QDeAreaType.FormulaGroup))))
      lApplication.MainCommandManager.DoExecuteCommand(lUp)
      Assert.Same(lSecond, lFormula.Group(0))
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub ConstantSelectionTogglesTheSelectionLine()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lFilter As QDuHeaderTree = lApplication.MainWindow.oFilter.LeftTree
    Dim lDrilldown As QDbDrilldown = CType(Find(lFilter.Root, "Calendar Year/Month").ModelObject, QDbDrilldown)
    Dim lLine As QDbSelectionLine = lDrilldown.SelectionLinesSpace(0)
    Try
      ' The view is the selection line's display in the SelectionDetail area, while the context
      ' keeps the filter tree's area type. A second run flips LocalConstantSelection back.
      Dim lCommand As QDbCommandBase = Run(lApplication, "ConstantSelection", lFilter, lLine.ToDisplayViewGet(New QDbDisplayContext(QDeAreaType.SelectionDetail)))
      Assert.True(lCommand.ExecutionResult)
      Assert.True(lLine.LocalConstantSelection)
      Run(lApplication, "ConstantSelection", lFilter, lLine.ToDisplayViewGet(New QDbDisplayContext(QDeAreaType.SelectionDetail)))
      Assert.False(lLine.LocalConstantSelection)
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub ChangeEditDisplaySwitchesAReusableKeyFigureToEditAndBack()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lNode As QDbViewNode = Find(lColumns.Root, "Sales Amount Europe")
    Dim lKeyFigure As QDbElement = CType(lNode.ModelObject, QDbElement)
    Try
      ' The starting state is recorded so the first run can be checked as a flip and the second as
      ' a return to it.
      Dim lGranted As Boolean = lKeyFigure.IsChangeGranted
      Assert.True(Run(lApplication, "ChangeEditDisplay", lColumns, lNode).ExecutionResult)
      Assert.NotEqual(lGranted, lKeyFigure.IsChangeGranted)
      Assert.True(Run(lApplication, "ChangeEditDisplay", lColumns, lNode).ExecutionResult)
      Assert.Equal(lGranted, lKeyFigure.IsChangeGranted)
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub AKeyFigureLoadedInTheInfoProviderAndUsedInTheQueryIsDroppedOnce()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lTree As QDuHeaderTree = lApplication.MainWindow.oInfoProvider
    ' Expanding the folder loads its content later. The loop pumps messages and polls up to 50
    ' times, 100 ms apart (about 5 s), until the key figure shows up.
    Run(lApplication, "Expand", lTree, Find(lTree.Root, "Restricted key figures"))
    Dim lNode As QDbViewNode = Nothing
    For lWait As Integer = 1 To 50
      Application.DoEvents()
      lNode = Find(lTree.Root, "Sales Amount Europe")
      If lNode IsNot Nothing Then Exit For
      Threading.Thread.Sleep(100)
    Next
    ' The node in the InfoProvider and the node in the query's columns share one model object.
    Assert.Same(lNode.ModelObject, Find(lApplication.MainWindow.oQueryView.oColumns.Root, "Sales Amount Europe").ModelObject)
    Run(lApplication, "ChangeEditDisplay", lTree, lNode)

    ' Dropping the query must still end with the empty query after the shared key figure was
    ' switched to edit.
    Discard(lApplication)
    Assert.Same(QDbQuery.Empty, lApplication.Query)
  End Sub

  ''' <summary>Save As on the columns' structure, the user typing iName into the save dialog.</summary>
  Friend Shared Function SaveStructureAs(ByVal iApplication As QDbApplicationData, ByVal iName As String) As QDbCommandBase
    Dim lColumns As QDuHeaderTree = iApplication.MainWindow.oQueryView.oColumns
    ' Same pattern as Discard, but it waits for the QDfSave dialog. The timer stops as soon as it
    ' finds the dialog, so the name is typed and OK is clicked only once.
    Dim lTimer As New Timer With {.Interval = 50}
    AddHandler lTimer.Tick,
      Sub()
        For Each lForm As Form In Application.OpenForms
          If TypeOf lForm Is QDfSave AndAlso lForm.Visible Then
            lTimer.Stop()
            lForm.Controls.Find("oTextBoxName", True)(0).Text = iName
            CType(lForm.Controls.Find("oButtonOk", True)(0), Button).PerformClick()
            Return
          End If
        Next
      End Sub
    lTimer.Start()
    Try
      ' Run does not return until the save dialog is closed. The returned command tells whether
      ' the save went through.
      Return Run(iApplication, "SaveAsElement", lColumns, Find(lColumns.Root, "Key Figures"))
    Finally
      lTimer.Dispose()
    End Try
  End Function

  <Fact>
  Public Sub SaveAsMakesTheStructureAReusableElementUnderTheNameGiven()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Try
      ' A successful save gives the structure the typed name and makes it reusable and no longer
      ' new.
      Assert.True(SaveStructureAs(lApplication, "SALES01_KF").ExecutionResult)
      Dim lStructure As QDbStructure = CType(lApplication.Query.Sheet.Columns.Using(0), QDbStructure)
      Assert.Equal("SALES01_KF", lStructure.Name.Value)
      Assert.True(lStructure.Reusable)
      Assert.False(lStructure.IsNew)
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub RemoveReferenceMakesTheReusableStructureALocalOne()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Try
      SaveStructureAs(lApplication, "SALES01_KF")
      ' Removing the reference keeps the structure in the query as a local one with all four
      ' members.
      Assert.True(Run(lApplication, "Dereference", lColumns, Find(lColumns.Root, "Key Figures")).ExecutionResult)
      Dim lStructure As QDbStructure = CType(lApplication.Query.Sheet.Columns.Using(0), QDbStructure)
      Assert.False(lStructure.Reusable)
      Assert.Equal(4, lStructure.Using.Count)
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub PropertyChangeFromThePropertiesPaneSetsTheDescription()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lNode As QDbViewNode = Find(lColumns.Root, "Quantity")
    Dim lMember As QDbElement = CType(lNode.ModelObject, QDbElement)
    Try
      ' As a property item hands its edited value over.
      Dim lText As New QDpPropertyMulti(lMember.Text)
      ' The property holds the edited text. It goes to PropertyChange through Properties, with an
      ' empty Messages array, as a property item hands them over.
      lText.Reset("Units sold", CheckState.Unchecked, False)
      Dim lCommand As QDbCommandPropertyChange = CType(lApplication.MainCommandManager.CommandGet("PropertyChange", New QDbCommandContext(lColumns.DisplayContext.AreaType, Views(lNode))), QDbCommandPropertyChange)
      lCommand.Properties = New Object() {lText}
      lCommand.Messages = New Object() {}
      lApplication.MainCommandManager.DoExecuteCommand(lCommand)

      Assert.True(lCommand.ExecutionResult)
      Assert.Equal("Units sold", lMember.Text.Value)
      ' The change marks the member as changed, and the tree relabels the node.
      Assert.True(lMember.Changed)
      Assert.NotNull(Find(lColumns.Root, "Units sold"))
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub SaveWritesAChangedReusableKeyFigureToTheServer()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lNode As QDbViewNode = Find(lColumns.Root, "Sales Amount Europe")
    Dim lKeyFigure As QDbElement = CType(lNode.ModelObject, QDbElement)
    Try
      ' The key figure is first switched to edit, so that its text can be changed and saved.
      Run(lApplication, "ChangeEditDisplay", lColumns, lNode)
      lKeyFigure.Text.Value = "Sales EU"
      ' SaveElement writes the key figure and clears its Changed flag.
      Assert.True(Run(lApplication, "SaveElement", lColumns, lNode).ExecutionResult)
      Assert.False(lKeyFigure.Changed)

      ' The store keeps each component as an XML file named by its technical name in the
      ' Components folder under DefaultPath.
      Dim lStore As String = CType(com.sap.bi.et.Communication.CommunicationFactory.RZX0, com.sap.bi.et.Communication.RZX0file).DefaultPath
      Assert.Contains("Sales EU", IO.File.ReadAllText(IO.Path.Combine(lStore, "Components", "SALES01_AMOUNT_EU.xml")))
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub RenameInPlaceIsRefusedForTheQuerysElements()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lNode As QDbViewNode = Find(lColumns.Root, "Quantity")
    Try
      ' The model base disables EditText for every model object, so the label editor never opens.
      lApplication.MainCommandManager.UpdateAllCommandStates(New QDbCommandContext(lColumns.DisplayContext.AreaType, Views(lNode)))
      Dim lEdit As New QDaItemEditEventArgs()
      lEdit.Init(False, lNode)
      ' OnItemBeforeEdit is raised by reflection, as the tree does when a label edit begins. A
      ' cancelled edit means the rename is refused.
      GetType(QDuHeaderTree).GetMethod("OnItemBeforeEdit", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lColumns, New Object() {lEdit})
      Assert.True(lEdit.Cancel)
      ' Refusing the edit must not leave all commands disabled.
      Assert.False(QDbCommandBase.DisableAllCommands)
    Finally
      Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub TheFilterDrilldownsContextMenuOffersRestrict()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lFilter As QDuHeaderTree = lApplication.MainWindow.oFilter.LeftTree
    ' Command states are computed for the filter's Calendar Year/Month drilldown, which fills the
    ' shared popup menu.
    lApplication.MainCommandManager.UpdateAllCommandStates(New QDbCommandContext(lFilter.DisplayContext.AreaType, Views(Find(lFilter.Root, "Calendar Year/Month"))))

    Dim lMenu As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem = lApplication.MainWindow.PopupMenu.ParentBarItem
    Assert.True(lMenu.Visible)
    ' Among the menu's items, the SelectValues command must be present and visible.
    Assert.Contains(lMenu.Items.OfType(Of IQDBarItem)(), Function(iItem) iItem.Command.Name = "SelectValues" AndAlso iItem.Command.Visible)
  End Sub

End Class

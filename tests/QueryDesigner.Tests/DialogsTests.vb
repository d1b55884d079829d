Imports System.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports com.sap.bi.et.BExOpenSaveServices
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The program's dialogs and property pages as the user meets them in the main window:
' a node is selected in a pane, the command is clicked in its context menu, a modal dialog is played
' by a timer.
Public Class DialogsTests
  Implements IDisposable

  Private mData As QDbApplicationData

  ''' <summary>Loads the sample query into the started designer.</summary>
  Private Function LoadSample() As QDbApplicationData
    mData = Designer.Start()
    mData.SyncLoadQuery("SALES01_Q001")
    Return mData
  End Function

  ''' <summary>Leaves no unsaved element behind for the next test: loads the sample again, answering No.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If mData Is Nothing Then Return
    WithDialog(Of QDfMessageBox)(Sub(iBox) iBox.DialogResult = DialogResult.No, Sub() mData.SyncLoadQuery("SALES01_Q001"))
  End Sub

  ''' <summary>The node of the tree that shows iText or the model object iText (depth first), or Nothing.</summary>
  Private Shared Function FindNode(ByVal iNodes As TreeNodeAdvCollection, ByVal iText As Object) As QDbViewNode
    For Each lNode As TreeNodeAdv In iNodes
      If lNode.Text.Equals(iText) OrElse TypeOf lNode Is QDbViewNode AndAlso CType(lNode, QDbViewNode).ModelObject Is iText Then Return CType(lNode, QDbViewNode)
      Dim lFound As QDbViewNode = FindNode(lNode.Nodes, iText)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ''' <summary>Selects the node iText in iTree as a click does, then clicks iName in the context menu.</summary>
  Private Shared Sub RunOn(ByVal iData As QDbApplicationData, ByVal iTree As QDuHeaderTree, ByVal iText As String, ByVal iName As String)
    Dim lNode As QDbViewNode = If(iTree.Root.Text = iText, iTree.Root, FindNode(iTree.Nodes, iText))
    Assert.NotNull(lNode)
    iTree.SelectedNode = lNode
    For Each lItem As XPMenus.BarItem In iData.MainWindow.PopupMenu.ParentBarItem.Items
      If lItem.ID = iName AndAlso lItem.Enabled AndAlso lItem.Visible Then
        lItem.PerformClick()
        Return
      End If
    Next
    Assert.Fail(iName & " is not in the menu")
  End Sub

  ''' <summary>Save As on the columns' structure, the user typing iName into the name dialog and clicking OK.</summary>
  Private Shared Sub SaveStructureAs(ByVal iData As QDbApplicationData, ByVal iName As String)
    WithDialog(Of QDfSave)(
      Sub(iDialog)
        iDialog.Controls.Find("oTextBoxName", True)(0).Text = iName
        CType(iDialog.Controls.Find("oButtonOk", True)(0), Button).PerformClick()
      End Sub,
      Sub() RunOn(iData, iData.MainWindow.oQueryView.oColumns, "Key Figures", "SaveAsElement"))
  End Sub

  ''' <summary>Whether the window takes input: Mono's modal loop disables its owner in the window system, not in Enabled.</summary>
  Private Shared Function TakesInput(ByVal iWindow As Form) As Boolean
    Dim lXplatUI As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
    Return CBool(lXplatUI.GetMethod("IsEnabled", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {iWindow.Handle}))
  End Function

  <Fact>
  Public Sub SaveAsEndsTheNameDialogSoTheMainWindowTakesInputAgain()
    Dim lData As QDbApplicationData = LoadSample()
    SaveStructureAs(lData, "SALES01_KF")
    Assert.True(CType(lData.Query.Sheet.Columns.Using(0), QDbStructure).Reusable)
    Assert.True(TakesInput(lData.MainWindow))
  End Sub

  ''' <summary>Lets the window's queued work (context updates, posted commands) run.</summary>
  Private Shared Sub Pump()
    For lRound As Integer = 1 To 5
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    Next
  End Sub

  <Fact>
  Public Sub TickingACharacteristicOnTheConditionPageAssignsItWithoutAnError()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lTree As QDuHeaderTree = lData.MainWindow.oConditions
    Dim lCondition As QDbCondition
    lData.MainCommandManager.DoViewCommand("ViewConditions", QDeViewOpenMode.Open)
    RunOn(lData, lTree, lTree.Root.Text, "NewCondition")
    lCondition = CType(lData.Query.Conditions.Using(0), QDbCondition)
    lTree.SelectedNode = FindNode(lTree.Nodes, lCondition)
    Pump()
    Dim lPage As QDuPropPageCondition = lData.MainWindow.oProperties.oPropCondition
    lPage.oCharacteristicAssignment.Value = "CHARACTERISTIC_COMBINATION"
    Pump()

    ' As a click on the item's check box sets it.
    For Each lItem As ListViewItem In lPage.oCharacteristics.Items
      If lItem.Text = "Region" Then lItem.Checked = True
    Next
    Pump()

    Assert.Equal(1, lCondition.Characteristics.Count)
    Assert.Equal("Region", lCondition.Characteristics(0).Text.Value)
  End Sub

  <Fact>
  Public Sub NewFormulaLeavesTheReusableKeyFigureInItsPlaceInTheStructure()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lColumns As QDuHeaderTree = lData.MainWindow.oQueryView.oColumns

    RunOn(lData, lColumns, "Key Figures", "NewFormula")

    Dim lTexts As New List(Of String)
    For Each lNode As TreeNodeAdv In FindNode(lColumns.Nodes, "Key Figures").Nodes
      lTexts.Add(lNode.Text)
    Next
    Assert.Equal(5, lTexts.Count)
    Assert.Equal(lTexts.IndexOf("Quantity") + 1, lTexts.IndexOf("Sales Amount Europe"))
  End Sub

  ' Job 6: the query's variable, once loaded in the InfoProvider too, is saved with the changed query
  <Fact>
  Public Sub SaveAllSavesTheQueryWhenItsVariableIsLoadedInTheInfoProvider()
    Dim lData As QDbApplicationData = LoadSample()
    ExpandPath(lData.MainWindow.oInfoProvider, "Time", "Calendar Year/Month", "Variables", "Calendar Month (Interval)")
    lData.Query.Text.Value = "Sales by region, all saved"
    lData.Query.Changed = True
    lData.MainCommandManager.DoExecuteCommand(QDbApplicationData.Commands()("SaveAll"))

    Assert.False(lData.Query.Changed)
  End Sub

  <Fact>
  Public Sub EditDialogOfAVariableLeavesTheDefaultValuesInThePropertiesPane()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lVariable As QDbViewNode = ExpandPath(lData.MainWindow.oInfoProvider, "Time", "Calendar Year/Month", "Variables", "Calendar Month (Interval)")
    Dim lTree As QDiTree = lData.MainWindow.oProperties.oPropVariable.oTreeDefaultValues.trvTree
    lData.MainWindow.oInfoProvider.SelectedNode = lVariable
    Pump()
    Assert.Same(lTree, lData.MainWindow.oProperties.oPropVariable.oTreeDefaultValues.Root.TreeView)

    WithDialog(Of QDfEditVariable)(Sub(iDialog) iDialog.oCancel.PerformClick(),
                                   Sub() RunOn(lData, lData.MainWindow.oInfoProvider, "Calendar Month (Interval)", "EditElement"))
    Pump()

    ' The pane's list of default values is still drawn in the pane, not in the dialog's tree.
    Assert.Same(lTree, lData.MainWindow.oProperties.oPropVariable.oTreeDefaultValues.Root.TreeView)
  End Sub

  ' Jobs 24, 35: Save rebuilds the variable's list in the InfoProvider; the saved variable stays highlighted and shown.
  <Fact>
  Public Sub SaveOfAVariableLeavesItSelectedInTheInfoProvider()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lTree As QDuHeaderTree = lData.MainWindow.oInfoProvider
    Dim lNode As QDbViewNode = ExpandPath(lTree, "Time", "Calendar Year/Month", "Variables", "Calendar Month (Interval)")
    Dim lVariable As QDbVariable = CType(lNode.ModelObject, QDbVariable)
    Dim lViews As New QDcView("DialogsTests")
    lViews.Add(lNode, False)
    lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("ChangeEditDisplay", New QDbCommandContext(lTree.DisplayContext.AreaType, lViews)))
    lVariable.Text.Value = "Calendar Month (Interval) saved"

    RunOn(lData, lTree, "Calendar Month (Interval)", "SaveElement")
    Pump()

    Assert.Same(lVariable, CType(lTree.trvTree.SelectedNode, QDbViewNode).ModelObject)
    Assert.Same(lVariable, lData.MainWindow.oProperties.oPropVariable.CommandContext.FirstView.ModelObject)
  End Sub

  ' Job 37: a new variable set to Replacement Path in its dialog shows the Query field at full height with its F4
  ' button, after the query check has marked the field with "No source specified".
  <Fact>
  Public Sub TheQueryFieldOfAReplacementPathVariableShowsWithItsF4Button()
    Dim lData As QDbApplicationData = LoadSample()
    ExpandPath(lData.MainWindow.oInfoProvider, "Region", "Region", "Variables")
    RunOn(lData, lData.MainWindow.oInfoProvider, "Variables", "NewVariable")
    Dim lHeight As Integer
    Dim lF4Shown As Boolean
    WithDialog(Of QDfEditVariable)(
      Sub(iDialog)
        Dim lPage As QDuPropPageVariable = CType(iDialog.Controls.Find("oProp", True)(0), QDuPropPageVariable)
        lPage.oComboVariableProcessingType.Value = "1"
        Dim lVariable As QDbVariable = CType(lPage.CommandContext.FirstView.ModelObject, QDbVariable)
        For lWait As Integer = 1 To 50
          Pump()
          If lVariable.ReplaceSourceText.Message IsNot Nothing Then Exit For
        Next
        Pump()
        lPage.TabControl.SelectedTab = lPage.oPageReplacementPath
        Pump()
        lHeight = lPage.oTextReplaceSource.Height
        lF4Shown = lPage.oTextReplaceSource.oButtonF4.Visible
        iDialog.oOK.PerformClick()
      End Sub,
      Sub() RunOn(lData, lData.MainWindow.oInfoProvider, "New Variable", "EditElement"))

    Assert.True(lHeight > 30, "Query field is " & lHeight & " px high")
    Assert.True(lF4Shown)
  End Sub

  ' Job 23: Remove reference puts the local copy into the Properties pane at once.
  <Fact>
  Public Sub RemoveReferenceShowsTheLocalCopyInThePropertiesPane()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lColumns As QDuHeaderTree = lData.MainWindow.oQueryView.oColumns
    SaveStructureAs(lData, "SALES01_KF")
    lColumns.SelectedNode = FindNode(lColumns.Nodes, "Key Figures")
    Pump()

    RunOn(lData, lColumns, "Key Figures", "Dereference")
    Pump()

    Dim lShown As QDbStructure = CType(lData.MainWindow.oProperties.oPropStructure.CommandContext.FirstView.ModelObject, QDbStructure)
    Assert.False(lShown.Reusable)
    Assert.Same(lData.Query.Sheet.Columns.Using(0), lShown)
  End Sub

  ' A window with a tree pane (here the double tree of the selection dialogs) that is closed and disposed
  ' leaves the shared default font, which the trees inherit, usable for the main window's trees.
  <Fact>
  Public Sub AClosedWindowWithATreeLeavesTheFontTheMainWindowDrawsWith()
    Dim lData As QDbApplicationData = Designer.Start()
    Using lForm As New Form()
      lForm.Controls.Add(New QDuDoubleTree())
      lForm.Show()
    End Using

    Assert.True(lData.MainWindow.oInfoProvider.trvTree.Font.GetHeight() > 0)
  End Sub

  <Fact>
  Public Sub VariableOrderDownIsEnabledAtOnceAfterUp()
    Dim lData As QDbApplicationData = LoadSample()
    ExpandPath(lData.MainWindow.oInfoProvider, "Region", "Region", "Variables")
    RunOn(lData, lData.MainWindow.oInfoProvider, "Variables", "NewVariable")
    ' Restrict on Region in the dynamic filter: the user picks the new variable in the selector, Add, OK.
    Dim lTimer As New Timer With {.Interval = 50}
    AddHandler lTimer.Tick,
      Sub()
        For Each lSelector As Form In Application.OpenForms
          If lSelector.Name = "SelUIDialog" AndAlso lSelector.Visible Then
            lTimer.Stop()
            CType(lSelector.Controls.Find("lstVariables", True)(0), ListBox).SetSelected(0, True)
            CType(lSelector.Controls.Find("btnAdd", True)(0), Button).PerformClick()
            CType(lSelector.Controls.Find("btnOK", True)(0), Button).PerformClick()
            Return
          End If
        Next
      End Sub
    lTimer.Start()
    RunOn(lData, lData.MainWindow.oFilter.RightTree, "Region", "SelectValues")
    lTimer.Dispose()
    Dim lPage As QDuPropPageQuery = lData.MainWindow.oProperties.oPropQuery
    lData.MainWindow.Show()
    Try
      lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("PropertiesQuery"))
      Pump()
      Assert.Equal(2, lPage.oTreeVariableOrder.Root.Nodes.Count)
      Dim lMoved As Object = CType(lPage.oTreeVariableOrder.Root.Nodes(1), QDbViewNode).ModelObject
      ' The line selected in the page's tree, then Up, as the page's button runs it.
      Dim lViews As New QDcView("DialogsTests")
      lViews.Add(CType(lPage.oTreeVariableOrder.Root.Nodes(1), QDbViewNode), False)
      lData.MainCommandManager.CalculateContext(lViews, QDeAreaType.QueryVariable)
      Assert.False(QDbApplicationData.Commands.Item("VariableOrderDown").Enabled)
      lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("VariableOrderUp", New QDbCommandContext(QDeAreaType.QueryVariable, lViews)))
      Pump()
      Assert.Same(lMoved, lData.Query.VariableOrder.Using(0))
      ' The moved variable, still selected, can go down again without being selected anew.
      Assert.True(QDbApplicationData.Commands.Item("VariableOrderDown").Enabled)
    Finally
      lData.MainWindow.Hide()
    End Try
  End Sub

  ' The Query page's zero suppression preview has no image for its values: the Present zeros box stays on the Value presentation page.
  <Fact>
  Public Sub PresentZerosShowsOnTheValuePresentationPage()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lPage As QDuPropPageQuery = lData.MainWindow.oProperties.oPropQuery
    lData.MainWindow.Show()
    Try
      lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("PropertiesQuery"))
      lPage.TabControl.SelectedTab = lPage.oPageValuePresentation
      Pump()
      Assert.True(lPage.oZeroPresentation.Visible)
    Finally
      lData.MainWindow.Hide()
    End Try
  End Sub

  ''' <summary>Average Price and its operands set to user entry, then its inverse formulas created from its context menu; returns the formula.</summary>
  Private Shared Function WithInverseFormulas(ByVal iData As QDbApplicationData) As QDbStructureMemberFormula
    Dim lColumns As QDuHeaderTree = iData.MainWindow.oQueryView.oColumns
    Dim lFormula As QDbStructureMemberFormula = CType(FindNode(lColumns.Nodes, "Average Price").ModelObject, QDbStructureMemberFormula)
    lFormula.InputMode.Value = "U"
    CType(lFormula.FormulaLines(0).Operand1, QDbElement).InputMode.Value = "U"
    CType(lFormula.FormulaLines(0).Operand2, QDbElement).InputMode.Value = "U"
    RunOn(iData, lColumns, "Average Price", "CreateInverseFormulas")
    Return lFormula
  End Function

  <Fact>
  Public Sub InverseFormulaDownMovesBackAtOnceAfterUp()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lFormula As QDbStructureMemberFormula = WithInverseFormulas(lData)
    Dim lFirst As QDbElement = lFormula.Group(0)
    Dim lSecond As QDbElement = lFormula.Group(1)

    ' The second line selected on the member's property page, then Up, then Down as the page's buttons run them.
    Dim lViews As New QDcView("DialogsTests")
    lViews.Add(CType(lSecond.ToDisplay(QDeAreaType.FormulaGroup), QDbViewNode), False)
    lData.MainCommandManager.CalculateContext(lViews, QDeAreaType.FormulaGroup)
    lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("InverseFormulaUp", New QDbCommandContext(QDeAreaType.FormulaGroup, lViews)))
    Assert.Same(lSecond, lFormula.Group(0))
    Dim lDown As QDbCommandBase = QDbApplicationData.Commands.Item("InverseFormulaDown")
    Assert.True(lDown.Enabled)
    lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("InverseFormulaDown", lData.MainCommandManager.CurrentCommandContext))
    Assert.Same(lFirst, lFormula.Group(0))
  End Sub

  ' The pooled Properties page first shows the Planning page of a key figure, then of
  ' the formula; the Formula group and its header sit in their parents' windows, with both inverse formulas.
  <Fact>
  Public Sub TheFormulaGroupIsShownOnTheFormulasPlanningPageAfterAKeyFigures()
    Dim lData As QDbApplicationData = LoadSample()
    WithInverseFormulas(lData)
    Dim lColumns As QDuHeaderTree = lData.MainWindow.oQueryView.oColumns
    Dim lPage As QDuPropPageStructureMember = lData.MainWindow.oProperties.oPropStructureMember
    lData.MainWindow.Show()
    Try
      For Each lName As String In {"Sales Amount", "Average Price"}
        lColumns.SelectedNode = FindNode(lColumns.Nodes, lName)
        Pump()
        CType(lPage.oPagePlanning.Parent, TabControl).SelectedTab = lPage.oPagePlanning
        Pump()
      Next
      Dim lGroup As Control = lPage.oDefaultGroupFormulaGroup
      Dim lGetParent As Reflection.MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("GetParent", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(IntPtr), GetType(Boolean)}, Nothing)
      Assert.Equal(lPage.oPagePlanning.Handle, CType(lGetParent.Invoke(Nothing, {lGroup.Handle, False}), IntPtr))
      Assert.Equal(lGroup.Handle, CType(lGetParent.Invoke(Nothing, {lGroup.Controls("oLabel").Handle, False}), IntPtr))
      Assert.Equal(2, lPage.oTreeFormulaGroup.Root.Nodes.Count)
    Finally
      lData.MainWindow.Hide()
    End Try
  End Sub

  ' Two key figures show no common technical name; the next single one shows its
  ' technical name under the caption "Technical name" again.
  <Fact>
  Public Sub TheTechnicalNameKeepsItsCaptionAfterTwoKeyFiguresWereSelected()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lColumns As QDuHeaderTree = lData.MainWindow.oQueryView.oColumns
    Dim lName As QDuPropItemTextBoxEdit = lData.MainWindow.oProperties.oPropStructureMember.oTechnicalName
    lColumns.SelectedNode = FindNode(lColumns.Nodes, "Sales Amount Europe")
    Pump()
    lColumns.trvTree.SetSelectedNode(New ArrayList({FindNode(lColumns.Nodes, "Sales Amount"), FindNode(lColumns.Nodes, "Quantity")}), lColumns.trvTree.SelectedNodes, TreeViewAdvAction.None, True, True)
    Pump()
    Assert.Equal("", lName.EditText)
    lColumns.SelectedNode = FindNode(lColumns.Nodes, "Sales Amount Europe")
    Pump()
    Assert.Equal("Technical name", lName.Text)
    Assert.Equal("SALES01_AMOUNT_EU", lName.EditText)
  End Sub

  ' The template page, like the member page, lets one element's technical name be edited and
  ' locks the empty name of several.
  <Fact>
  Public Sub TheTemplatePageLocksTheTechnicalNameOfSeveralElementsOnly()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lColumns As QDuHeaderTree = lData.MainWindow.oQueryView.oColumns
    Dim lPage As New QDuPropPageTemplate()
    lData.MainWindow.oProperties.Controls.Add(lPage)
    Try
      Dim lViews As New QDcView("DialogsTests")
      For Each lName As String In {"Sales Amount", "Quantity"}
        lViews.Add(FindNode(lColumns.Nodes, lName), False)
        lPage.CommandContext = New QDbCommandContext(QDeAreaType.Column, lViews)
        Assert.Equal(lViews.Count > 1, lPage.oTextBoxTechnicalName.ReadOnly)
      Next
    Finally
      lPage.Dispose()
    End Try
  End Sub

  <Fact>
  Public Sub DoubleClickOnAnEditableOperandInsertsItIntoTheFormula()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lTokens As Integer = -1
    Dim lOtherEditors As Integer = 0
    Dim lOther As New Timer()
    lOther.Interval = 50
    WithDialog(Of QDfEditElement)(
      Sub(iDialog)
        ' A second editor (the operand's own) is counted and cancelled.
        AddHandler lOther.Tick, Sub()
                                  For Each lForm As Form In Application.OpenForms
                                    If TypeOf lForm Is QDfEditElement AndAlso lForm IsNot iDialog AndAlso lForm.Visible Then
                                      lOtherEditors += 1
                                      CType(lForm, QDfEditElement).oCancel1.PerformClick()
                                    End If
                                  Next
                                End Sub
        lOther.Start()
        Dim lFormula As QDuFormula = CType(iDialog.DetailEditor, QDuFormula)
        Dim lCount As Integer = lFormula.Tokens.Count
        ' The user double-clicks the operand Sales Amount (a selection, which has an editor).
        lFormula.LeftTree.SelectedNode = FindNode(lFormula.LeftTree.Nodes, "Sales Amount")
        Pump()
        GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lFormula.LeftTree.trvTree, {EventArgs.Empty})
        Pump()
        lTokens = lFormula.Tokens.Count - lCount
        iDialog.oCancel1.PerformClick()
      End Sub,
      Sub() RunOn(lData, lData.MainWindow.oQueryView.oColumns, "Average Price", "EditElement"))
    lOther.Dispose()

    Assert.Equal(0, lOtherEditors)
    Assert.NotEqual(0, lTokens)
  End Sub

  <Fact>
  Public Sub RefusedDeleteOfAReusableStructureShowsItsColumnsAsTheReference()
    Dim lData As QDbApplicationData = LoadSample()
    lData.MainWindow.Show()
    Dim lTexts As New List(Of String)
    Try
      SaveStructureAs(lData, "SALES01_KF")
      ExpandPath(lData.MainWindow.oInfoProvider, "Structures", "With key figures", "Key Figures")
      ' The user answers Yes to "... will be deleted ... Continue?", then to "... still in use! Do you want to see details?".
      Dim lAnswered As New List(Of Form)
      Using lTimer As New Timer()
        lTimer.Interval = 50
        AddHandler lTimer.Tick, Sub()
                                  For Each lForm As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                    If TypeOf lForm Is QDfMessageBox AndAlso lForm.Visible AndAlso Not lAnswered.Contains(lForm) Then
                                      lAnswered.Add(lForm)
                                      lForm.DialogResult = DialogResult.Yes
                                    End If
                                  Next
                                End Sub
        lTimer.Start()
        RunOn(lData, lData.MainWindow.oInfoProvider, "Key Figures", "Delete")
      End Using
      Assert.Equal(2, lAnswered.Count)
      Pump()
      CollectTexts(lData.MainWindow.oWhereUsed.Nodes, lTexts)
    Finally
      lData.MainWindow.Hide()
    End Try

    Assert.Contains("Structure 'Key Figures' is used in...", lTexts)
    Assert.DoesNotContain("Found no references within this query!", lTexts)
  End Sub

  ' Job 49: the variable's "used in" node of the other queries, once loaded, names the stored query that uses
  ' it (a row whose element is loaded was dropped although nothing was to be ignored)
  <Fact>
  Public Sub WhereUsedOfTheVariableListsTheStoredQueryThatUsesIt()
    Dim lData As QDbApplicationData = LoadSample()
    ExpandPath(lData.MainWindow.oInfoProvider, "Time", "Calendar Year/Month", "Variables", "Calendar Month (Interval)")
    RunOn(lData, lData.MainWindow.oInfoProvider, "Calendar Month (Interval)", "WhereUsed")
    Dim lUsedIn As QDbWhereUsedInfo = QDbWhereUsedManager.ExternalReferences.Children()(0)

    lUsedIn.GetValues()

    Assert.Contains(lUsedIn.Children().Cast(Of QDbWhereUsedInfo)(), Function(iInfo) iInfo.Element Is lData.Query)
  End Sub

  ' Job 49: after the query's Save As, its variable's where-used list names the variable order as often as
  ' before (once; an earlier test's query copy that the server refused stays a user of the variable)
  <Fact>
  Public Sub WhereUsedAfterSaveAsQueryListsTheVariableOrderNoMoreOften()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lAreas As Func(Of Integer) =
      Function()
        ExpandPath(lData.MainWindow.oInfoProvider, "Time", "Calendar Year/Month", "Variables", "Calendar Month (Interval)")
        RunOn(lData, lData.MainWindow.oInfoProvider, "Calendar Month (Interval)", "WhereUsed")
        Pump()
        Dim lTexts As New List(Of String)
        CollectTexts(lData.MainWindow.oWhereUsed.Nodes, lTexts)
        Return lTexts.FindAll(Function(iText) iText = "Area 'Variable order'").Count
      End Function
    Dim lBefore, lAfter As Integer
    lData.MainWindow.Show()
    Try
      lBefore = lAreas()
      Answering(
        Sub(iForm)
          Dim lDialog As OSSaveAsDialog = TryCast(iForm, OSSaveAsDialog)
          If lDialog Is Nothing Then iForm.DialogResult = DialogResult.No : Return
          lDialog.txtTechName.Text = "SALES01_Q002"
          lDialog.btnOk.PerformClick()
        End Sub,
        Sub() lData.MainCommandManager.DoExecuteCommand(QDbApplicationData.Commands()("SaveAsQuery")))
      lAfter = lAreas()
    Finally
      lData.MainWindow.Hide()
    End Try

    Assert.Equal(lBefore, lAfter)
  End Sub

  Private Shared Sub CollectTexts(ByVal iNodes As TreeNodeAdvCollection, ByVal cTexts As List(Of String))
    For Each lNode As TreeNodeAdv In iNodes
      cTexts.Add(lNode.Text)
      CollectTexts(lNode.Nodes, cTexts)
    Next
  End Sub

  ''' <summary>Expands the nodes iPath names (but the last) one below the other through the Expand command, as the tree's
  ''' expansion runs it (folders load on their first expansion); returns the last.</summary>
  Private Function ExpandPath(ByVal iTree As QDuHeaderTree, ByVal ParamArray iPath() As String) As QDbViewNode
    Dim lNode As QDbViewNode = Nothing
    Dim lNodes As TreeNodeAdvCollection = iTree.Nodes
    For Each lText As String In iPath
      lNode = Nothing
      For lWait As Integer = 1 To 50
        lNode = FindNode(lNodes, lText)
        If lNode IsNot Nothing Then Exit For
        Pump()
      Next
      Assert.True(lNode IsNot Nothing, lText & " does not show")
      If lText Is iPath(iPath.Length - 1) Then Exit For
      Dim lViews As New QDcView("DialogsTests")
      lViews.Add(lNode, False)
      mData.MainCommandManager.DoExecuteCommand(mData.MainCommandManager.CommandGet("Expand", New QDbCommandContext(iTree.DisplayContext.AreaType, lViews)))
      lNodes = lNode.Nodes
    Next
    Return lNode
  End Function

End Class

Imports System.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Jobs 38-48: clipboard, remove, delete on the server, undo/redo, panes, layouts, toolbars, refresh,
' expand/collapse and technical names, each run from the main window as the user runs it.
Public Class EditAndViewTests

  ''' <summary>Loads the sample query; a query changed by an earlier test is dropped unsaved.</summary>
  Friend Shared Function Load() As QDbApplicationData
    Return Designer.Start()
  End Function

  ''' <summary>
  ''' Takes the first entry the sheet's columns use and casts it to a structure; if that entry is no
  ''' QDbStructure, the cast throws and the calling test fails right there.
  ''' </summary>
  Private Shared Function Columns(ByVal iData As QDbApplicationData) As QDbStructure
    Return CType(iData.Query.Sheet.Columns.Using(0), QDbStructure)
  End Function

  ''' <summary>
  ''' Joins the members' texts with "|" in the structure's order, so a single string comparison
  ''' checks both which members are there and their order, e.g. "Sales Amount|Quantity|Sales Amount
  ''' Europe".
  ''' </summary>
  Private Shared Function Texts(ByVal iStructure As QDbStructure) As String
    Dim lTexts As New List(Of String)
    For Each lMember As QDbElement In iStructure.Using
      lTexts.Add(lMember.Text.Value)
    Next
    Return String.Join("|", lTexts.ToArray())
  End Function

  ''' <summary>
  ''' Searches depth first: each node is tested before its children, and the first match wins. Nodes
  ''' that are no QDbViewNode are never matched, but their children are still searched. Only child
  ''' nodes that already exist are visited, since nothing is expanded here. Returns Nothing when no
  ''' node matches.
  ''' </summary>
  Friend Shared Function FindNode(ByVal iNodes As TreeNodeAdvCollection, ByVal iMatch As Func(Of QDbViewNode, Boolean)) As QDbViewNode
    For Each lNode As TreeNodeAdv In iNodes
      Dim lView As QDbViewNode = TryCast(lNode, QDbViewNode)
      If lView IsNot Nothing AndAlso iMatch(lView) Then Return lView
      Dim lFound As QDbViewNode = FindNode(lNode.Nodes, iMatch)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  <Fact>
  Public Sub CopyAndPasteAMemberAddsACopyBelowTheTarget()
    Dim lData As QDbApplicationData = Load()
    Dim lWindow As QDfMain = lData.MainWindow
    Dim lStructure As QDbStructure = Columns(lData)
    Dim lQuantity As QDbElement = CType(lStructure.Using(1), QDbElement)
    ' The copy is taken from the second member, Quantity, and pasted onto the fourth; Paste is
    ' asserted enabled before it is clicked.
    lData.MainCommandManager.CalculateContext(lQuantity)
    lWindow.barCopy.PerformClick()
    lData.MainCommandManager.CalculateContext(CType(lStructure.Using(3), QDbElement))
    Assert.True(lWindow.barPaste.Enabled)
    lWindow.barPaste.PerformClick()

    ' The copy is expected as the last member: the four members become five, index 4 holds a new
    ' object with Quantity's text.
    Dim lCopy As QDbElement = CType(lStructure.Using(lStructure.Using.Count - 1), QDbElement)
    Assert.Equal(5, lStructure.Using.Count)
    Assert.Equal("Quantity", lCopy.Text.Value)
    Assert.NotSame(lQuantity, lCopy)
  End Sub

  <Fact>
  Public Sub RemoveTakesTheFormulaOutAndUndoBringsItBack()
    Dim lData As QDbApplicationData = Load()
    Dim lWindow As QDfMain = lData.MainWindow
    Dim lStructure As QDbStructure = Columns(lData)
    ' The fourth member is Average Price, the one missing from the texts after Remove.
    lData.MainCommandManager.CalculateContext(CType(lStructure.Using(3), QDbElement))
    ' The shared designer keeps the undo steps of earlier tests (20 at most).
    Dim lUndoSteps As Integer = lWindow.barUndoList.ChildCaptions.Count
    lWindow.barRemove.PerformClick()
    Assert.Equal("Sales Amount|Quantity|Sales Amount Europe", Texts(lStructure))

    ' The viewer shows Undo and Redo to debug users only (QDgDebug.IsDebugUser); shown as for them.
    lWindow.barUndo.Visible = True
    lWindow.barRedo.Visible = True
    ' One more undo step than before, capped at 20: e.g. 7 steps become 8, and 20 stay 20.
    Assert.Equal(Math.Min(lUndoSteps + 1, 20), lWindow.barUndoList.ChildCaptions.Count)
    lWindow.barUndo.PerformClick()
    Assert.Equal("Sales Amount|Quantity|Sales Amount Europe|Average Price", Texts(lStructure))
    Assert.Equal(1, lWindow.barRedoList.ChildCaptions.Count)
    ' Hidden again so that later tests sharing the designer find Undo and Redo as the viewer shows
    ' them.
    lWindow.barUndo.Visible = False
    lWindow.barRedo.Visible = False
  End Sub

  <Fact>
  Public Sub ViewCommandsShowAndHideTheirPanes()
    Dim lData As QDbApplicationData = Load()
    Dim lWindow As QDfMain = lData.MainWindow
    For Each lItem As QDiBarItem In New QDiBarItem() {lWindow.barViewProperties, lWindow.barViewTaskBar, lWindow.barViewInfoProvider,
        lWindow.barViewFilter, lWindow.barViewQueryView, lWindow.barViewExceptions,
        lWindow.barViewConditions, lWindow.barViewWhereUsed, lWindow.barViewDocumetation}
      ' The pane belongs to the command stored under the bar item's ID; the cast fails for an ID
      ' whose command is no view command.
      Dim lControl As Control = CType(QDbApplicationData.Commands()(lItem.ID), QDbCommandViewBase).ViewControl
      Dim lShown As Boolean = lWindow.ViewControlClosable(lControl)
      lItem.PerformClick()
      ' Not applies to the whole comparison, so this asserts that the first click flipped the
      ' pane's state and the second restored it; the item's ID names the failing item.
      Assert.True(Not lShown = lWindow.ViewControlClosable(lControl), lItem.ID)
      lItem.PerformClick()
      Assert.True(lShown = lWindow.ViewControlClosable(lControl), lItem.ID)
    Next
  End Sub

  <Fact>
  Public Sub PredefinedLayoutsRestoreThePanes()
    Dim lData As QDbApplicationData = Load()
    Dim lWindow As QDfMain = lData.MainWindow
    lWindow.barPredefinedOldQueryDesinger.PerformClick()
    Assert.True(lWindow.ViewControlClosable(lWindow.oFilter))
    ' Both clicks together leave the filter pane not closable, which the default layout must then
    ' undo.
    lWindow.barViewFilter.PerformClick()
    lWindow.barViewCells.PerformClick()
    Assert.False(lWindow.ViewControlClosable(lWindow.oFilter))

    lWindow.barPredefinedDefault.PerformClick()
    Assert.True(lWindow.ViewControlClosable(lWindow.oFilter))
    Assert.False(lWindow.ViewControlClosable(lWindow.oCells))
  End Sub

  <Fact>
  Public Sub RefreshRedisplaysTheQuery()
    Dim lData As QDbApplicationData = Load()
    Dim lWindow As QDfMain = lData.MainWindow
    ' With the rows' tree emptied, the Region node can only come back if Refresh redisplays the
    ' query itself.
    lWindow.oQueryView.oRows.Root = Nothing
    lWindow.barRefresh.PerformClick()
    Assert.NotNull(FindNode(lWindow.oQueryView.oRows.Nodes, Function(n) n.Text = "Region"))
  End Sub

  <Fact>
  Public Sub TechnicalNameToggleCyclesTheDisplay()
    Dim lData As QDbApplicationData = Load()
    Dim lWindow As QDfMain = lData.MainWindow
    ' Text mode is set first so the toggle starts from a known mode: 0 before it, 1 after it, and
    ' the key figure's node then shows AMOUNT.
    lWindow.barTechnicalNameText.PerformClick()
    Assert.Equal(0, CInt(lData.TechnicalNamePresentation))
    lWindow.barToggleTechName.PerformClick()
    Assert.Equal(1, CInt(lData.TechnicalNamePresentation))
    Dim lNode As QDbViewNode = FindNode(lWindow.oInfoProvider.Nodes, Function(n) TypeOf n.ModelObject Is QDbKeyFigure AndAlso n.Text.Contains("Sales Amount"))
    Assert.Contains("AMOUNT", CType(lNode, TreeNodeAdv).Text)
    ' Back to text mode for the tests that follow.
    lWindow.barTechnicalNameText.PerformClick()
  End Sub

  ' Refresh (F5) in each technical-name mode leaves the members' texts in Columns as they were.
  <Fact>
  Public Sub RefreshKeepsTheTextsOfEachTechnicalNameMode()
    Dim lWindow As QDfMain = Load().MainWindow
    ' Reads the texts of the members under the first node below the Columns root, joined with "|",
    ' each time it is called.
    Dim lTexts As Func(Of String) = Function() String.Join("|", lWindow.oQueryView.oColumns.Root.Nodes(0).Nodes.Cast(Of TreeNodeAdv).Select(Function(n) n.Text))
    Try
      ' The last mode in the list is text mode, so a full run ends in it; the Finally block also
      ' restores it when an assertion fails part way.
      For Each lMode As XPMenus.BarItem In {lWindow.barTechnicalNameKey, lWindow.barTechnicalNameKeyText, lWindow.barTechnicalNameTextKey, lWindow.barTechnicalNameText}
        lMode.PerformClick()
        Dim lBefore As String = lTexts()
        lWindow.barRefresh.PerformClick()
        Assert.Equal(lBefore, lTexts())
      Next
    Finally
      lWindow.barTechnicalNameText.PerformClick()
    End Try
  End Sub

End Class

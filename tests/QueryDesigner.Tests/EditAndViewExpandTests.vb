Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 47, Expand: expanding the InfoProvider's restricted key figure folder loads it on demand, also
' right after a query was opened again (the reload's clearing of the tree is no collapse by the user).
Public Class EditAndViewExpandTests

  <Fact>
  Public Sub ExpandingTheRestrictedKeyFigureFolderRightAfterAReloadLoadsIt()
    Dim lData As QDbApplicationData = Designer.Start()
    lData.SyncLoadQuery("SALES01_Q001")
    Dim lWindow As QDfMain = lData.MainWindow
    Dim lFolder As QDbViewNode = EditAndViewTests.FindNode(lWindow.oInfoProvider.Nodes, Function(n) n.ModelObject Is lData.Query.InfoProvider.RestrictedKeyfigures)
    Assert.False(lData.Query.InfoProvider.RestrictedKeyfigures.Loaded)
    lFolder.Expanded = True
    Dim lEnd As Date = Now.AddSeconds(10)
    While EditAndViewTests.FindNode(lFolder.Nodes, Function(n) n.Text.Contains("Europe")) Is Nothing AndAlso Now < lEnd
      System.Windows.Forms.Application.DoEvents()
    End While
    Assert.True(lData.Query.InfoProvider.RestrictedKeyfigures.Loaded)
    Assert.NotNull(EditAndViewTests.FindNode(lFolder.Nodes, Function(n) n.Text.Contains("Europe")))
  End Sub

  ' Expand on several selected nodes at once loads the values of each load-on-demand node among them
  <Fact>
  Public Sub ExpandingTheRootAndTheRestrictedKeyFigureFolderTogetherLoadsTheFolder()
    Dim lData As QDbApplicationData = Designer.Start()
    Dim lTree As QDuHeaderTree = lData.MainWindow.oInfoProvider
    Dim lViews As New QDcView("EditAndViewExpandTests")
    lViews.Add(lTree.Root, False)
    lViews.Add(EditAndViewTests.FindNode(lTree.Nodes, Function(n) n.ModelObject Is lData.Query.InfoProvider.RestrictedKeyfigures), False)
    Assert.False(lData.Query.InfoProvider.RestrictedKeyfigures.Loaded)
    lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("Expand", New QDbCommandContext(lTree.DisplayContext.AreaType, lViews)))
    Assert.True(lData.Query.InfoProvider.RestrictedKeyfigures.Loaded)
  End Sub

  ' Expand all on the InfoProvider's node keeps its children, and on a characteristic's values node loads and shows the values
  <Fact>
  Public Sub ExpandingAllOfTheInfoProviderAndOfTheValuesRebuildsTheirChildren()
    Dim lData As QDbApplicationData = Designer.Start()
    Dim lTree As QDuHeaderTree = lData.MainWindow.oInfoProvider
    Dim lValues As QDbViewNode = EditAndViewTests.FindNode(lTree.Nodes, Function(n) TypeOf n.ModelObject Is QDcValue)
    Dim lAsyncCounter As Reflection.FieldInfo = GetType(QDbCommandManager).GetField("mAsyncCounter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    ' The values first: the InfoProvider's rebuild takes their node out of the tree.
    For Each lNode As QDbViewNode In {lValues, lTree.Root}
      Dim lViews As New QDcView("EditAndViewExpandTests")
      lViews.Add(lNode, False)
      Dim lBusy As Integer = CInt(lAsyncCounter.GetValue(lData.MainCommandManager))
      lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("ExpandAll", New QDbCommandContext(lTree.DisplayContext.AreaType, lViews)))
      ' The rebuild runs on the UI thread once the fetch has ended; then the command is no longer busy.
      Dim lEnd As Date = Now.AddSeconds(10)
      While CInt(lAsyncCounter.GetValue(lData.MainCommandManager)) > lBusy AndAlso Now < lEnd
        System.Windows.Forms.Application.DoEvents()
      End While
    Next
    Assert.Equal(2, lTree.Root.Nodes.Count)
    Assert.NotNull(EditAndViewTests.FindNode(lValues.Nodes, Function(n) n.Text = "Europe"))
  End Sub

  ' The reusable key figure of the columns, switched to edit mode and described anew but not saved,
  ' keeps its new description through the folder's load
  <Fact>
  Public Sub ExpandingTheRestrictedKeyFigureFolderKeepsAnUnsavedChangeOfItsKeyFigure()
    Dim lData As QDbApplicationData = Designer.Start()
    Try
      Dim lKeyFigure As QDbElement = DescribeAnewAndExpand(lData, "Sales Amount Europe", "Sales Europe changed",
        Function(n) n.ModelObject Is lData.Query.InfoProvider.RestrictedKeyfigures)

      Assert.Equal("Sales Europe changed", lKeyFigure.Text.Value)
    Finally
      BuildingTests.Discard(lData)
    End Try
  End Sub

  ' The same for the columns' structure saved as a reusable one and the InfoProvider's
  ' structure folder
  <Fact>
  Public Sub ExpandingTheStructureFolderKeepsAnUnsavedChangeOfItsStructure()
    Dim lData As QDbApplicationData = Designer.Start()
    Try
      BuildingTests.SaveStructureAs(lData, "ZKF_R4")
      Dim lStructure As QDbElement = DescribeAnewAndExpand(lData, "Key Figures", "Key Figures changed",
        Function(n) n.Text = "With key figures")

      Assert.Equal("Key Figures changed", lStructure.Text.Value)
      Assert.Equal(4, lStructure.Using.Count)
    Finally
      BuildingTests.Discard(lData)
    End Try
  End Sub

  ''' <summary>Switches the columns' element iText to edit mode and describes it as iNewText, as the Properties
  ''' pane's change command does; then expands the InfoProvider folder that iIsFolder finds and waits for its load.</summary>
  Private Shared Function DescribeAnewAndExpand(ByVal iData As QDbApplicationData, ByVal iText As String, ByVal iNewText As String,
                                                ByVal iIsFolder As Func(Of QDbViewNode, Boolean)) As QDbElement
    Dim lColumns As QDuHeaderTree = iData.MainWindow.oQueryView.oColumns
    Dim lNode As QDbViewNode = BuildingTests.Find(lColumns.Root, iText)
    Dim lElement As QDbElement = CType(lNode.ModelObject, QDbElement)
    Dim lViews As New QDcView("EditAndViewExpandTests")
    lViews.Add(lNode, False)
    iData.MainCommandManager.DoExecuteCommand(iData.MainCommandManager.CommandGet("ChangeEditDisplay", New QDbCommandContext(lColumns.DisplayContext.AreaType, lViews)))
    lElement.Text.Value = iNewText
    lElement.Changed = True
    Dim lFolder As QDbViewNode = EditAndViewTests.FindNode(iData.MainWindow.oInfoProvider.Nodes, iIsFolder)
    Dim lList As QDcElementMeta = CType(lFolder.ModelObject, QDcElementMeta)
    lFolder.Expanded = True
    Dim lEnd As Date = Now.AddSeconds(10)
    While Not lList.Loaded AndAlso Now < lEnd
      System.Windows.Forms.Application.DoEvents()
    End While
    Assert.True(lList.Loaded)
    Return lElement
  End Function

End Class

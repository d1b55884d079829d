Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The start: the designer set up as its host starts it (QDbApplicationData.Init against the
' back-end stand-in), then the sample query loaded as the first load does it (LoadFromServer, then
' OutputInvoke into the panes); a later load first removes the query that is open.
Public Class StartTests

  Private Const cSampleQuery As String = "SALES01_Q001"

  ''' <summary>The model objects shown one level under a pane's root.</summary>
  Private Shared Function Shown(ByVal iRoot As QDbViewNode) As List(Of Object)
    Dim lResult As New List(Of Object)
    For Each lNode As QDbViewNode In iRoot.Nodes
      lResult.Add(lNode.ModelObject)
    Next
    Return lResult
  End Function

  <Fact>
  Public Sub TheSampleQueryOpensIntoThePanesOfTheMainWindow()
    Dim lData As QDbApplicationData = Designer.Start()

    Dim lWindow As QDfMain = lData.MainWindow
    Assert.Same(lWindow, lData.MainCommandManager.Window)
    Assert.Same(lData.MainCommandManager, lData.CurrentCommandManager())
    Assert.True(lData.MainCommandManager.CommandGet("PropertiesQuery").Enabled)

    Dim lQuery As QDbQuery = lData.Query
    Assert.Equal(cSampleQuery, lQuery.Name.Value)
    Assert.Same(lQuery.InfoProvider, lWindow.oInfoProvider.Root.ModelObject)
    Dim lRow As QDbDrilldown = Assert.IsType(Of QDbDrilldown)(Assert.Single(Shown(lWindow.oQueryView.oRows.Root)))
    Assert.Equal("REGION", lRow.Characteristic.Name.Value)
    Dim lStructure As QDbStructure = Assert.IsType(Of QDbStructure)(Assert.Single(Shown(lWindow.oQueryView.oColumns.Root)))
    ' The key figure of a member is a value of the back end's key-figure characteristic, not a local one.
    Dim lAmount As QDbSelection = CType(lStructure.Using(0), QDbSelection)
    Assert.False(lAmount.SelectionLinesSpace(0).Characteristic.IsLocal)
    Dim lTexts As New List(Of String)
    For Each lNode As QDbViewNode In lWindow.oQueryView.oColumns.Root.Nodes(0).Nodes
      lTexts.Add(lNode.Text)
    Next
    Assert.Equal(New String() {"Sales Amount", "Quantity", "Sales Amount Europe", "Average Price"}, lTexts.ToArray())
    Dim lFilter As QDbDrilldown = Assert.IsType(Of QDbDrilldown)(Assert.Single(Shown(lWindow.oFilter.LeftTree.Root)))
    Assert.Equal("0CALMONTH", lFilter.Characteristic.Name.Value)
    Assert.Same(lQuery, CType(lWindow.oPropertySelector.oTree.Root.Nodes(0), QDbViewNode).ModelObject)
  End Sub

  <Fact>
  Public Sub LoadingAgainRemovesTheOpenQueryWithItsStructureFirst()
    Dim lData As QDbApplicationData = Designer.Start()
    Dim lFirst As QDbElement = CType(lData.Query.Sheet.Columns.Using(0), QDbElement)

    lData.SyncLoadQuery(cSampleQuery)

    Dim lSecond As QDbElement = CType(lData.Query.Sheet.Columns.Using(0), QDbElement)
    Assert.NotSame(lFirst, lSecond)
    Assert.Same(lSecond, QDgGlobal.Elements(lSecond.Uid))
    Assert.Equal(4, lSecond.Using.Count)
  End Sub

End Class

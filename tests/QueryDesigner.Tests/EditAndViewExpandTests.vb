Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 47, Expand: expanding the InfoProvider's restricted key figure folder loads it on demand.
' Pending: passes when it is the run's first load of the sample query; after an earlier test has
' loaded it, the folder stays collapsed and unloaded (not yet found why).
Public Class EditAndViewExpandTests

  <Fact>
  Public Sub ExpandingTheRestrictedKeyFigureFolderLoadsIt()
    Dim lData As QDbApplicationData = EditAndViewTests.Load()
    Dim lWindow As QDfMain = lData.MainWindow
    Dim lFolder As QDbViewNode = EditAndViewTests.FindNode(lWindow.oInfoProvider.Nodes, Function(n) n.ModelObject Is lData.Query.InfoProvider.RestrictedKeyfigures)
    Assert.NotNull(lFolder)
    Assert.False(lData.Query.InfoProvider.RestrictedKeyfigures.Loaded)
    lWindow.oInfoProvider.SelectedNode = lFolder
    lFolder.Expanded = False
    lFolder.Expanded = True
    Dim lEnd As Date = Now.AddSeconds(10)
    While Not lData.Query.InfoProvider.RestrictedKeyfigures.Loaded AndAlso Now < lEnd
      System.Windows.Forms.Application.DoEvents()
    End While
    Assert.True(lData.Query.InfoProvider.RestrictedKeyfigures.Loaded)
    Assert.NotNull(EditAndViewTests.FindNode(lFolder.Nodes, Function(n) n.Text.Contains("Europe")))
  End Sub

End Class

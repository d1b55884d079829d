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

End Class
